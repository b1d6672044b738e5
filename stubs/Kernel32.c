/* Stand-in for Kernel32, a Windows DLL that is not to be had here: just the two functions that
   ClassLibrary's clsStopWatch declares, so that it runs under Mono. Built into libKernel32.so
   beside each project's binaries (Directory.Build.targets). The counter is the machine's
   monotonic clock in nanoseconds, so its frequency is 10^9 counts a second. */
#include <time.h>

short QueryPerformanceCounter(long long *x)
{
    struct timespec ts;
    if (clock_gettime(CLOCK_MONOTONIC, &ts) != 0) return 0;
    *x = (long long)ts.tv_sec * 1000000000LL + ts.tv_nsec;
    return 1;
}

short QueryPerformanceFrequency(long long *x)
{
    *x = 1000000000LL;
    return 1;
}
