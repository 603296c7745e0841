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
#include <sys/stat.h>

typedef int32_t BOOL;
typedef uint32_t DWORD;
typedef uint16_t WCHAR;
typedef intptr_t HANDLE;

#define TRUE 1
#define FALSE 0
#define INVALID_HANDLE_VALUE ((HANDLE)-1)

/* Windows error codes (winerror.h). */
#define ERROR_SUCCESS 0
#define ERROR_INVALID_FUNCTION 1
#define ERROR_FILE_NOT_FOUND 2
#define ERROR_PATH_NOT_FOUND 3
#define ERROR_TOO_MANY_OPEN_FILES 4
#define ERROR_ACCESS_DENIED 5
#define ERROR_INVALID_HANDLE 6
#define ERROR_NOT_ENOUGH_MEMORY 8
#define ERROR_INVALID_DRIVE 15
#define ERROR_NOT_SAME_DEVICE 17
#define ERROR_NO_MORE_FILES 18
#define ERROR_WRITE_PROTECT 19
#define ERROR_SEEK 25
#define ERROR_GEN_FAILURE 31
#define ERROR_SHARING_VIOLATION 32
#define ERROR_HANDLE_EOF 38
#define ERROR_NOT_SUPPORTED 50
#define ERROR_FILE_EXISTS 80
#define ERROR_INVALID_PARAMETER 87
#define ERROR_DISK_FULL 112
#define ERROR_INSUFFICIENT_BUFFER 122
#define ERROR_INVALID_NAME 123
#define ERROR_NEGATIVE_SEEK 131
#define ERROR_DIR_NOT_EMPTY 145
#define ERROR_BUSY 170
#define ERROR_ALREADY_EXISTS 183
#define ERROR_FILENAME_EXCED_RANGE 206
#define ERROR_FILE_TOO_LARGE 223
#define ERROR_DIRECTORY 267
#define ERROR_THREAD_MODE_ALREADY_BACKGROUND 400
#define ERROR_THREAD_MODE_NOT_BACKGROUND 401
#define ERROR_IO_DEVICE 1117
#define ERROR_JOURNAL_NOT_ACTIVE 1179
#define ERROR_CANT_RESOLVE_FILENAME 1921

/* The Windows error code that GetLastError gives after this call. */
static inline void set_last_error(DWORD code) { errno = (int)code; }

/* File attributes (winnt.h). */
#define FILE_ATTRIBUTE_READONLY 0x1
#define FILE_ATTRIBUTE_HIDDEN 0x2
#define FILE_ATTRIBUTE_SYSTEM 0x4
#define FILE_ATTRIBUTE_DIRECTORY 0x10
#define FILE_ATTRIBUTE_ARCHIVE 0x20
#define FILE_ATTRIBUTE_NORMAL 0x80
#define INVALID_FILE_ATTRIBUTES 0xFFFFFFFFu

typedef struct { DWORD dwLowDateTime; DWORD dwHighDateTime; } FILETIME;

/* The stand-in's own helpers are not entries of the library. */
#pragma GCC visibility push(hidden)

/* paths.c: Windows paths and names on this machine. */
char *win_path(const WCHAR *path);                 /* the path rule (README); NULL for NULL */
char *utf16_to_utf8(const WCHAR *s);
int utf8_to_utf16(const char *s, WCHAR *out, int out_chars); /* chars written, NUL excluded; -1 if it does not fit */
DWORD error_from_errno(int err);                   /* an errno as a Windows error code */
DWORD not_found_error(const char *path);           /* ERROR_FILE_NOT_FOUND or ERROR_PATH_NOT_FOUND */

/* attributes.c: what Windows keeps of a file that Linux keeps elsewhere or not at all. */
DWORD file_attributes(const char *path, int fd, const struct stat *st);
int set_file_attributes(const char *path, int fd, const struct stat *st, DWORD attributes);
void mark_archive(int fd);                          /* a file written to is to be backed up again */
FILETIME creation_time(const char *path, int fd, const struct stat *st);
int set_creation_time(int fd, FILETIME ft);
FILETIME filetime_from(struct timespec ts);
struct timespec timespec_from(FILETIME ft);

/* files.c: the handles that CreateFile gave out. */
#define HANDLE_READ 0x1
#define HANDLE_WRITE 0x2
#define HANDLE_WRITE_ATTRIBUTES 0x4
#define HANDLE_DIRECTORY 0x8
#define HANDLE_WRITTEN 0x10
int handle_fd(HANDLE h, int *flags);               /* the descriptor of a handle of ours, or -1 (ERROR_INVALID_HANDLE set) */
void handle_set_flags(int fd, int flags);

#pragma GCC visibility pop

#endif
