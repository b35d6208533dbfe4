/* Stand-in for the Windows CE NTLM security provider ntlmssp.dll: NTLMSetUserInfo and NTLMDeleteUser,
 * which keep the local user accounts the FTP server lets in. Here the accounts are a table in memory
 * (user names only: nothing here serves a login, so no password is kept). Names compare without
 * regard to ASCII case, as Windows user names do. Strings arrive as UTF-16. Built into libwince.so. */
#include "wince.h"
#include <stddef.h>

#define NTLM_MAXUSERS 64
#define NTLM_MAXNAME 64

static uint16_t ntlm_users[NTLM_MAXUSERS][NTLM_MAXNAME + 1];
static int ntlm_count;

static uint16_t ntlm_lower(uint16_t c) { return c >= 'A' && c <= 'Z' ? c + 32 : c; }

static size_t ntlm_len(const uint16_t *s) { size_t n = 0; while (s[n]) n++; return n; }

static int ntlm_find(const uint16_t *user)
{
    for (int i = 0; i < ntlm_count; i++) {
        const uint16_t *a = ntlm_users[i], *b = user;
        while (*a && ntlm_lower(*a) == ntlm_lower(*b)) { a++; b++; }
        if (*a == 0 && *b == 0) return i;
    }
    return -1;
}

/* Adds the user, or keeps the one of that name (its password would change). FALSE for no name, a
 * name that is too long or a full table. */
int32_t NTLMSetUserInfo(const uint16_t *user, const uint16_t *password)
{
    size_t n;
    (void)password;
    if (!user || !(n = ntlm_len(user)) || n > NTLM_MAXNAME) return 0;
    if (ntlm_find(user) >= 0) return 1;
    if (ntlm_count == NTLM_MAXUSERS) return 0;
    for (size_t i = 0; i <= n; i++) ntlm_users[ntlm_count][i] = user[i];
    ntlm_count++;
    return 1;
}

/* Removes the user; FALSE when there is no such user. */
int32_t NTLMDeleteUser(const uint16_t *user)
{
    int i;
    if (!user || (i = ntlm_find(user)) < 0) return 0;
    ntlm_count--;
    for (size_t k = 0; k <= NTLM_MAXNAME; k++) ntlm_users[i][k] = ntlm_users[ntlm_count][k];
    return 1;
}
