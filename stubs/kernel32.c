/* Stand-in for the Windows Kernel32 calls that Modbus.GetCurrentTime declares: a performance
   counter on the monotonic clock, counting nanoseconds. Built into libKernel32.so, which Mono
   loads for Lib "Kernel32" when this folder is on LD_LIBRARY_PATH. */
#include <stdint.h>
#include <time.h>

short QueryPerformanceCounter(int64_t *count)
{
    struct timespec now;
    clock_gettime(CLOCK_MONOTONIC, &now);
    *count = (int64_t)now.tv_sec * 1000000000 + now.tv_nsec;
    return 1;
}

short QueryPerformanceFrequency(int64_t *frequency)
{
    *frequency = 1000000000;
    return 1;
}
