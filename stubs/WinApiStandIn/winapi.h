/* Windows API stand-in (Mono on Linux): shared definitions of the stand-in's entries.
 * The project's own declarations (Declare / DllImport) stay as written; the assemblies'
 * <Assembly>.dll.config files point the entries that the running jobs reach at this library.
 * GetLastError travels through errno: Mono keeps errno as the thread's last error after a call
 * whose declaration sets SetLastError (every VB Declare does), so Marshal.GetLastWin32Error()
 * gives the Windows code that an entry leaves in errno. */
#ifndef WINAPI_STANDIN_H
#define WINAPI_STANDIN_H

#include <errno.h>
#include <stdint.h>

typedef int32_t BOOL;
typedef uint32_t DWORD;

#define TRUE 1
#define FALSE 0

/* Windows error codes (winerror.h). */
#define ERROR_SUCCESS 0
#define ERROR_INVALID_HANDLE 6
#define ERROR_INVALID_PARAMETER 87

/* The Windows error code that GetLastError gives after this call. */
static inline void set_last_error(DWORD code) { errno = (int)code; }

#endif
