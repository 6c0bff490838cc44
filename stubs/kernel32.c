/* Stand-in for the two kernel32 functions that frmMain declares: QueryPerformanceCounter and
 * QueryPerformanceFrequency. Windows DLLs are not to be had off Windows, and a VB Declare can only
 * reach a native library, so this one stand-in is C. The build compiles it into the output folder
 * as libkernel32.so, where Mono finds it for Lib "kernel32". */
#include <stdint.h>
#include <time.h>

/* The counter is a monotonic clock in nanoseconds. */
int QueryPerformanceCounter(int64_t *count)
{
    struct timespec now;
    if (clock_gettime(CLOCK_MONOTONIC, &now) != 0)
        return 0;
    *count = (int64_t)now.tv_sec * 1000000000 + now.tv_nsec;
    return 1;
}

/* So the frequency is 1,000,000,000 ticks a second. */
int QueryPerformanceFrequency(int64_t *frequency)
{
    *frequency = 1000000000;
    return 1;
}
