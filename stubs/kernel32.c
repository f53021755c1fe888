/* Stand-in for Windows' kernel32 under Mono: only GetTickCount, the one call
   that PayloadCodec declares, giving the milliseconds of a monotonic clock
   as the 64-bit integer that its Declare reads (As Long). */
#include <stdint.h>
#include <time.h>

int64_t GetTickCount(void)
{
    struct timespec now;
    clock_gettime(CLOCK_MONOTONIC, &now);
    return (int64_t)now.tv_sec * 1000 + now.tv_nsec / 1000000;
}
