/* Stand-in for Windows' kernel32 under Mono: only GetTickCount, the one call
   that PayloadCodec declares, giving the milliseconds of a monotonic clock
   as a 32-bit count that wraps, as the Windows call does. */
#include <stdint.h>
#include <time.h>

uint32_t GetTickCount(void)
{
    struct timespec now;
    clock_gettime(CLOCK_MONOTONIC, &now);
    return (uint32_t)((uint64_t)now.tv_sec * 1000 + now.tv_nsec / 1000000);
}
