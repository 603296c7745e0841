/* Windows API stand-in (Mono on Linux): kernel32's last error and thread entries that the file-IO
 * service calls. A thread's priority is its Linux nice value; background mode is the lowest CPU
 * priority and the idle I/O class, for the calling thread only (the pseudo handle of
 * GetCurrentThread), as Windows allows it. */
#define _GNU_SOURCE
#include "winapi.h"
#include <sys/resource.h>
#include <sys/syscall.h>
#include <unistd.h>

#define CURRENT_THREAD ((HANDLE)-2)
#define THREAD_MODE_BACKGROUND_BEGIN 0x10000
#define THREAD_MODE_BACKGROUND_END 0x20000
#define IOPRIO_WHO_PROCESS 1
#define IOPRIO_CLASS_SHIFT 13
#define IOPRIO_CLASS_IDLE 3

static __thread int background;                     /* in background mode, and the nice value before it */
static __thread int nice_before;

/* The code that the next GetLastError gives (Marshal.GetLastWin32Error after the next call that keeps it). */
void SetLastError(DWORD dwErrCode)
{
    set_last_error(dwErrCode);
}

HANDLE GetCurrentThread(void)
{
    return CURRENT_THREAD;
}

static int set_nice(int value)
{
    return setpriority(PRIO_PROCESS, (id_t)syscall(SYS_gettid), value);
}

BOOL SetThreadPriority(HANDLE hThread, int nPriority)
{
    if (hThread != CURRENT_THREAD) { set_last_error(ERROR_INVALID_HANDLE); return FALSE; }
    int r;
    switch (nPriority) {
    case THREAD_MODE_BACKGROUND_BEGIN:
        if (background) { set_last_error(ERROR_THREAD_MODE_ALREADY_BACKGROUND); return FALSE; }
        errno = 0;
        nice_before = getpriority(PRIO_PROCESS, (id_t)syscall(SYS_gettid));
        r = set_nice(19);
        if (r == 0) syscall(SYS_ioprio_set, IOPRIO_WHO_PROCESS, 0, IOPRIO_CLASS_IDLE << IOPRIO_CLASS_SHIFT);
        if (r == 0) background = 1;
        break;
    case THREAD_MODE_BACKGROUND_END:
        if (!background) { set_last_error(ERROR_THREAD_MODE_NOT_BACKGROUND); return FALSE; }
        syscall(SYS_ioprio_set, IOPRIO_WHO_PROCESS, 0, 0);   /* the I/O class that follows the CPU priority */
        r = set_nice(nice_before);
        if (r == 0) background = 0;
        break;
    case -15: r = set_nice(19); break;              /* THREAD_PRIORITY_IDLE */
    case -2: r = set_nice(10); break;               /* LOWEST */
    case -1: r = set_nice(5); break;                /* BELOW_NORMAL */
    case 0: r = set_nice(0); break;                 /* NORMAL */
    case 1: r = set_nice(-5); break;                /* ABOVE_NORMAL */
    case 2: r = set_nice(-10); break;               /* HIGHEST */
    case 15: r = set_nice(-20); break;              /* TIME_CRITICAL */
    default: set_last_error(ERROR_INVALID_PARAMETER); return FALSE;
    }
    if (r != 0) { set_last_error(error_from_errno(errno)); return FALSE; }
    set_last_error(ERROR_SUCCESS);
    return TRUE;
}
