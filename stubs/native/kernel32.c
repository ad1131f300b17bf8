/* Stand-in for the one kernel32 call SecManSrv makes: the UTC time as a Windows FILETIME
   (100 ns ticks since 1601-01-01). */
#include <stdint.h>
#include <time.h>

typedef struct { uint32_t dwLowDateTime, dwHighDateTime; } FILETIME;

void GetSystemTimeAsFileTime(FILETIME *pft)
{
    struct timespec ts;
    clock_gettime(CLOCK_REALTIME, &ts);
    uint64_t t = (uint64_t)ts.tv_sec * 10000000ULL + ts.tv_nsec / 100 + 116444736000000000ULL;
    pft->dwLowDateTime = (uint32_t)t;
    pft->dwHighDateTime = (uint32_t)(t >> 32);
}
