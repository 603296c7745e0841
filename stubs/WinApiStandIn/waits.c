/* Windows API stand-in (Mono on Linux): the waits and timer entries that 013's MELRADEX_Sleep and
 * SleepHighRes call (user32 MsgWaitForMultipleObjectsEx, kernel32 SleepEx, winmm timeGetDevCaps).
 * There is no message queue and no asynchronous procedure call here: a wait runs to its timeout. */
#include "winapi.h"
#include <sched.h>
#include <time.h>

#define INFINITE 0xFFFFFFFFu
#define WAIT_TIMEOUT 258u
#define WAIT_FAILED 0xFFFFFFFFu
#define TIMERR_NOERROR 0
#define TIMERR_NOCANDO 97

/* Sleeps the whole time: a signal that cuts nanosleep short sleeps the rest. */
static void sleep_ms(DWORD ms)
{
    struct timespec left;
    if (ms == INFINITE) {
        for (;;) {
            left.tv_sec = 3600; left.tv_nsec = 0;
            nanosleep(&left, NULL);
        }
    }
    left.tv_sec = ms / 1000;
    left.tv_nsec = (long)(ms % 1000) * 1000000L;
    while (nanosleep(&left, &left) == -1 && errno == EINTR)
        ;
}

/* Waits for handles or for input in the thread's message queue. Here a thread has no message
 * queue and the stand-in holds no waitable handles: with no handles the call waits for the
 * timeout and returns WAIT_TIMEOUT; a handle it cannot wait on fails with ERROR_INVALID_HANDLE. */
DWORD MsgWaitForMultipleObjectsEx(DWORD nCount, const void *pHandles, DWORD dwMilliseconds,
                                  DWORD dwWakeMask, DWORD dwFlags)
{
    (void)pHandles; (void)dwWakeMask; (void)dwFlags;
    if (nCount != 0) {
        set_last_error(ERROR_INVALID_HANDLE);
        return WAIT_FAILED;
    }
    sleep_ms(dwMilliseconds);
    set_last_error(ERROR_SUCCESS);
    return WAIT_TIMEOUT;
}

/* Suspends the thread. 0 gives up the rest of the time slice. No callback can end an alertable
 * wait early here, so the return value is always 0 (the full time elapsed). */
DWORD SleepEx(DWORD dwMilliseconds, BOOL bAlertable)
{
    (void)bAlertable;
    if (dwMilliseconds == 0)
        sched_yield();
    else
        sleep_ms(dwMilliseconds);
    set_last_error(ERROR_SUCCESS);
    return 0;
}

typedef struct { uint32_t wPeriodMin; uint32_t wPeriodMax; } TIMECAPS;

/* The timer's resolution in whole milliseconds: the smallest period is the monotonic clock's
 * resolution rounded up to 1 ms, the largest is Windows' 1,000,000 ms. */
uint32_t timeGetDevCaps(TIMECAPS *ptc, uint32_t cbtc)
{
    struct timespec res;
    if (ptc == NULL || cbtc != sizeof(TIMECAPS) || clock_getres(CLOCK_MONOTONIC, &res) != 0)
        return TIMERR_NOCANDO;
    ptc->wPeriodMin = (uint32_t)((res.tv_sec * 1000000000LL + res.tv_nsec + 999999) / 1000000);
    if (ptc->wPeriodMin == 0) ptc->wPeriodMin = 1;
    ptc->wPeriodMax = 1000000;
    return TIMERR_NOERROR;
}
