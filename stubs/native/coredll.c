/* Stand-in for the Windows CE system library coredll.dll: the calls ADP600 makes to it. The system
 * time is this machine's UTC time; setting it only moves this library's own offset and never
 * changes the machine's clock. */
#include "wince.h"

static time_t offset;

uint32_t GetSystemTime(SYSTEMTIME *st)
{
    struct timeval tv;
    struct tm t;
    time_t now;
    gettimeofday(&tv, 0);
    now = tv.tv_sec + offset;
    gmtime_r(&now, &t);
    st->Year = t.tm_year + 1900; st->Month = t.tm_mon + 1; st->DayOfWeek = t.tm_wday; st->Day = t.tm_mday;
    st->Hour = t.tm_hour; st->Minute = t.tm_min; st->Second = t.tm_sec; st->Milliseconds = tv.tv_usec / 1000;
    return 1;
}

uint32_t SetSystemTime(SYSTEMTIME *st)
{
    struct tm t = { 0 };
    t.tm_year = st->Year - 1900; t.tm_mon = st->Month - 1; t.tm_mday = st->Day;
    t.tm_hour = st->Hour; t.tm_min = st->Minute; t.tm_sec = st->Second;
    offset = timegm(&t) - time(0);
    return 1;
}
