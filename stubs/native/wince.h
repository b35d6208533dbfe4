/* Types shared by the native stand-ins of the Windows CE board and system libraries. */
#define _GNU_SOURCE
#include <stdint.h>
#include <time.h>
#include <sys/time.h>

typedef struct { uint16_t Year, Month, DayOfWeek, Day, Hour, Minute, Second, Milliseconds; } SYSTEMTIME;

uint32_t GetSystemTime(SYSTEMTIME *st);
uint32_t SetSystemTime(SYSTEMTIME *st);
