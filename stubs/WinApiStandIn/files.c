/* Windows API stand-in (Mono on Linux): kernel32's file handles. A handle is the file's Linux
 * descriptor; the stand-in keeps the access it was opened with. Share modes are not enforced
 * (Linux locks are advisory) and I/O is synchronous: an OVERLAPPED structure gives the offset of
 * the read or write. */
#define _GNU_SOURCE
#include "winapi.h"
#include <fcntl.h>
#include <pthread.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <unistd.h>

#define GENERIC_READ 0x80000000u
#define GENERIC_WRITE 0x40000000u
#define GENERIC_EXECUTE 0x20000000u
#define GENERIC_ALL 0x10000000u
#define FILE_READ_DATA 0x1u
#define FILE_WRITE_DATA 0x2u
#define FILE_APPEND_DATA 0x4u
#define FILE_WRITE_EA 0x10u
#define FILE_EXECUTE 0x20u
#define FILE_WRITE_ATTRIBUTES 0x100u
#define CREATE_NEW 1
#define CREATE_ALWAYS 2
#define OPEN_EXISTING 3
#define OPEN_ALWAYS 4
#define TRUNCATE_EXISTING 5
#define FILE_FLAG_WRITE_THROUGH 0x80000000u
#define FILE_FLAG_BACKUP_SEMANTICS 0x02000000u
#define HANDLE_OPEN 0x100
#define HANDLE_VOLUME 0x200

static pthread_mutex_t table_lock = PTHREAD_MUTEX_INITIALIZER;
static int *table;                                  /* flags by descriptor; 0: not a handle of ours */
static int table_size;

static int register_fd(int fd, int flags)
{
    pthread_mutex_lock(&table_lock);
    if (fd >= table_size) {
        int size = table_size ? table_size : 256;
        while (size <= fd) size *= 2;
        int *grown = realloc(table, size * sizeof *table);
        if (grown == NULL) { pthread_mutex_unlock(&table_lock); return -1; }
        memset(grown + table_size, 0, (size - table_size) * sizeof *table);
        table = grown;
        table_size = size;
    }
    table[fd] = flags | HANDLE_OPEN;
    pthread_mutex_unlock(&table_lock);
    return 0;
}

int handle_fd(HANDLE h, int *flags)
{
    int f = 0;
    pthread_mutex_lock(&table_lock);
    if (h >= 0 && h < table_size) f = table[h];
    pthread_mutex_unlock(&table_lock);
    if ((f & HANDLE_OPEN) == 0) {
        set_last_error(ERROR_INVALID_HANDLE);
        return -1;
    }
    if (flags) *flags = f;
    return (int)h;
}

void handle_set_flags(int fd, int flags)
{
    pthread_mutex_lock(&table_lock);
    if (fd >= 0 && fd < table_size && (table[fd] & HANDLE_OPEN)) table[fd] |= flags;
    pthread_mutex_unlock(&table_lock);
}

/* \\.\X: is the volume itself (here: the root), which Windows opens without backup semantics. */
static int is_volume_path(const WCHAR *name)
{
    return name[0] == '\\' && name[1] == '\\' && name[2] == '.' && name[3] == '\\' &&
           ((name[4] >= 'A' && name[4] <= 'Z') || (name[4] >= 'a' && name[4] <= 'z')) && name[5] == ':' && name[6] == 0;
}

HANDLE CreateFileW(const WCHAR *lpFileName, DWORD dwDesiredAccess, DWORD dwShareMode, void *lpSecurityAttributes,
                   DWORD dwCreationDisposition, DWORD dwFlagsAndAttributes, HANDLE hTemplateFile)
{
    (void)dwShareMode; (void)lpSecurityAttributes; (void)hTemplateFile;
    if (lpFileName == NULL || lpFileName[0] == 0) { set_last_error(ERROR_PATH_NOT_FOUND); return INVALID_HANDLE_VALUE; }
    if (dwCreationDisposition < CREATE_NEW || dwCreationDisposition > TRUNCATE_EXISTING) {
        set_last_error(ERROR_INVALID_PARAMETER);
        return INVALID_HANDLE_VALUE;
    }
    char *path = win_path(lpFileName);
    if (path == NULL) { set_last_error(ERROR_NOT_ENOUGH_MEMORY); return INVALID_HANDLE_VALUE; }

    int read = (dwDesiredAccess & (GENERIC_READ | GENERIC_ALL | GENERIC_EXECUTE | FILE_READ_DATA | FILE_EXECUTE)) != 0;
    int write_data = (dwDesiredAccess & (GENERIC_WRITE | GENERIC_ALL | FILE_WRITE_DATA)) != 0;
    int write = write_data || (dwDesiredAccess & FILE_APPEND_DATA);
    int flags = (read ? HANDLE_READ : 0) | (write ? HANDLE_WRITE : 0) |
                ((write || (dwDesiredAccess & (FILE_WRITE_ATTRIBUTES | FILE_WRITE_EA))) ? HANDLE_WRITE_ATTRIBUTES : 0);
    struct stat st;
    int existed = stat(path, &st) == 0;
    DWORD code = ERROR_SUCCESS;
    int fd = -1;

    if (existed && S_ISDIR(st.st_mode)) {
        int volume = is_volume_path(lpFileName);
        if (!volume && (dwFlagsAndAttributes & FILE_FLAG_BACKUP_SEMANTICS) == 0) code = ERROR_ACCESS_DENIED;
        else if (dwCreationDisposition == CREATE_NEW) code = ERROR_FILE_EXISTS;
        else if (dwCreationDisposition == CREATE_ALWAYS || dwCreationDisposition == TRUNCATE_EXISTING) code = ERROR_ACCESS_DENIED;
        else if ((fd = open(path, O_RDONLY | O_DIRECTORY | O_CLOEXEC)) < 0) code = error_from_errno(errno);
        flags = (flags & HANDLE_WRITE_ATTRIBUTES) | HANDLE_DIRECTORY | (volume ? HANDLE_VOLUME : 0);
    } else if (existed && dwCreationDisposition == CREATE_NEW) {
        code = ERROR_FILE_EXISTS;
    } else if (existed && write && (st.st_mode & S_IWUSR) == 0) {
        code = ERROR_ACCESS_DENIED;                 /* a read-only file */
    } else if (!existed && (dwCreationDisposition == OPEN_EXISTING || dwCreationDisposition == TRUNCATE_EXISTING)) {
        code = not_found_error(path);
    } else if (dwCreationDisposition == TRUNCATE_EXISTING && !write_data) {
        code = ERROR_INVALID_PARAMETER;
    } else {
        int o = O_CLOEXEC | (read && write ? O_RDWR : write ? O_WRONLY : O_RDONLY);
        if (write && !write_data) o |= O_APPEND;
        if (dwFlagsAndAttributes & FILE_FLAG_WRITE_THROUGH) o |= O_DSYNC;
        if (dwCreationDisposition == CREATE_NEW) o |= O_CREAT | O_EXCL;
        else if (dwCreationDisposition == CREATE_ALWAYS) o |= O_CREAT | O_TRUNC;
        else if (dwCreationDisposition == OPEN_ALWAYS) o |= O_CREAT;
        else if (dwCreationDisposition == TRUNCATE_EXISTING) o |= O_TRUNC;
        fd = open(path, o, (dwFlagsAndAttributes & FILE_ATTRIBUTE_READONLY) ? 0444 : 0666);
        if (fd < 0) {
            code = errno == ENOENT ? not_found_error(path) : errno == EEXIST ? ERROR_FILE_EXISTS : error_from_errno(errno);
        } else if (!existed || (o & O_TRUNC)) {
            /* Windows gives a new or overwritten file the attributes asked for, and the archive attribute. */
            struct stat now;
            if (fstat(fd, &now) == 0)
                set_file_attributes(path, fd, &now, (dwFlagsAndAttributes & 0x3127u) | FILE_ATTRIBUTE_ARCHIVE);
        }
    }
    if (fd >= 0 && register_fd(fd, flags) != 0) {
        close(fd);
        fd = -1;
        code = ERROR_NOT_ENOUGH_MEMORY;
    }
    free(path);
    if (fd < 0) {
        set_last_error(code);
        return INVALID_HANDLE_VALUE;
    }
    /* Opening an existing file where one may be created tells so. */
    set_last_error(existed && (dwCreationDisposition == OPEN_ALWAYS || dwCreationDisposition == CREATE_ALWAYS) ? ERROR_ALREADY_EXISTS : ERROR_SUCCESS);
    return fd;
}

BOOL CloseHandle(HANDLE hObject)
{
    if (hObject == -1 || hObject == -2) { set_last_error(ERROR_SUCCESS); return TRUE; }  /* pseudo handles */
    int fd = handle_fd(hObject, NULL);
    if (fd < 0) return FALSE;
    pthread_mutex_lock(&table_lock);
    table[fd] = 0;
    pthread_mutex_unlock(&table_lock);
    if (close(fd) != 0) { set_last_error(error_from_errno(errno)); return FALSE; }
    set_last_error(ERROR_SUCCESS);
    return TRUE;
}

typedef struct { uintptr_t Internal; uintptr_t InternalHigh; DWORD Offset; DWORD OffsetHigh; HANDLE hEvent; } OVERLAPPED;

/* Reads or writes the whole count, as Windows does on a file, unless the end of the file comes first. */
static BOOL transfer(HANDLE hFile, void *buffer, DWORD count, DWORD *done, OVERLAPPED *ov, int writing)
{
    int flags;
    int fd = handle_fd(hFile, &flags);
    if (done) *done = 0;
    if (fd < 0) return FALSE;
    if (flags & HANDLE_DIRECTORY) { set_last_error(ERROR_INVALID_FUNCTION); return FALSE; }
    if ((flags & (writing ? HANDLE_WRITE : HANDLE_READ)) == 0) { set_last_error(ERROR_ACCESS_DENIED); return FALSE; }
    off_t offset = ov ? (off_t)(((uint64_t)ov->OffsetHigh << 32) | ov->Offset) : -1;
    DWORD total = 0;
    while (total < count) {
        char *p = (char *)buffer + total;
        ssize_t n;
        if (ov) n = writing ? pwrite(fd, p, count - total, offset + total) : pread(fd, p, count - total, offset + total);
        else n = writing ? write(fd, p, count - total) : read(fd, p, count - total);
        if (n < 0 && errno == EINTR) continue;
        if (n < 0) {
            if (done) *done = total;
            set_last_error(error_from_errno(errno));
            return FALSE;
        }
        if (n == 0) break;                          /* end of file */
        total += (DWORD)n;
    }
    if (ov) {
        lseek(fd, offset + total, SEEK_SET);
        ov->Internal = 0;
        ov->InternalHigh = total;
    }
    if (writing && total > 0 && (flags & HANDLE_WRITTEN) == 0) {
        mark_archive(fd);
        handle_set_flags(fd, HANDLE_WRITTEN);
    }
    if (done) *done = total;
    set_last_error(ERROR_SUCCESS);
    return TRUE;
}

BOOL ReadFile(HANDLE hFile, void *lpBuffer, DWORD nNumberOfBytesToRead, DWORD *lpNumberOfBytesRead, OVERLAPPED *lpOverlapped)
{
    return transfer(hFile, lpBuffer, nNumberOfBytesToRead, lpNumberOfBytesRead, lpOverlapped, 0);
}

BOOL WriteFile(HANDLE hFile, const void *lpBuffer, DWORD nNumberOfBytesToWrite, DWORD *lpNumberOfBytesWritten, OVERLAPPED *lpOverlapped)
{
    return transfer(hFile, (void *)lpBuffer, nNumberOfBytesToWrite, lpNumberOfBytesWritten, lpOverlapped, 1);
}

BOOL SetFilePointerEx(HANDLE hFile, int64_t liDistanceToMove, int64_t *lpNewFilePointer, DWORD dwMoveMethod)
{
    int fd = handle_fd(hFile, NULL);
    if (fd < 0) return FALSE;
    if (dwMoveMethod > 2) { set_last_error(ERROR_INVALID_PARAMETER); return FALSE; }
    off_t base = dwMoveMethod == 0 ? 0 : lseek(fd, 0, dwMoveMethod == 1 ? SEEK_CUR : SEEK_END);
    if (base < 0) { set_last_error(error_from_errno(errno)); return FALSE; }
    if (base + liDistanceToMove < 0) { set_last_error(ERROR_NEGATIVE_SEEK); return FALSE; }
    off_t pos = lseek(fd, base + liDistanceToMove, SEEK_SET);
    if (pos < 0) { set_last_error(error_from_errno(errno)); return FALSE; }
    if (lpNewFilePointer) *lpNewFilePointer = pos;
    set_last_error(ERROR_SUCCESS);
    return TRUE;
}

BOOL FlushFileBuffers(HANDLE hFile)
{
    int flags;
    int fd = handle_fd(hFile, &flags);
    if (fd < 0) return FALSE;
    if ((flags & HANDLE_WRITE) == 0) { set_last_error(ERROR_ACCESS_DENIED); return FALSE; }
    if (fsync(fd) != 0) { set_last_error(error_from_errno(errno)); return FALSE; }
    set_last_error(ERROR_SUCCESS);
    return TRUE;
}

BOOL SetEndOfFile(HANDLE hFile)
{
    int flags;
    int fd = handle_fd(hFile, &flags);
    if (fd < 0) return FALSE;
    if ((flags & HANDLE_WRITE) == 0 || (flags & HANDLE_DIRECTORY)) { set_last_error(ERROR_ACCESS_DENIED); return FALSE; }
    off_t pos = lseek(fd, 0, SEEK_CUR);
    if (pos < 0 || ftruncate(fd, pos) != 0) { set_last_error(error_from_errno(errno)); return FALSE; }
    if ((flags & HANDLE_WRITTEN) == 0) { mark_archive(fd); handle_set_flags(fd, HANDLE_WRITTEN); }
    set_last_error(ERROR_SUCCESS);
    return TRUE;
}

typedef struct {
    DWORD dwFileAttributes;
    FILETIME ftCreationTime, ftLastAccessTime, ftLastWriteTime;
    DWORD dwVolumeSerialNumber, nFileSizeHigh, nFileSizeLow, nNumberOfLinks, nFileIndexHigh, nFileIndexLow;
} BY_HANDLE_FILE_INFORMATION;

BOOL GetFileInformationByHandle(HANDLE hFile, BY_HANDLE_FILE_INFORMATION *info)
{
    int fd = handle_fd(hFile, NULL);
    struct stat st;
    if (fd < 0) return FALSE;
    if (fstat(fd, &st) != 0) { set_last_error(error_from_errno(errno)); return FALSE; }
    info->dwFileAttributes = file_attributes(NULL, fd, &st);
    info->ftCreationTime = creation_time(NULL, fd, &st);
    info->ftLastAccessTime = filetime_from(st.st_atim);
    info->ftLastWriteTime = filetime_from(st.st_mtim);
    info->dwVolumeSerialNumber = (DWORD)st.st_dev;
    uint64_t size = S_ISDIR(st.st_mode) ? 0 : (uint64_t)st.st_size;
    info->nFileSizeHigh = (DWORD)(size >> 32);
    info->nFileSizeLow = (DWORD)size;
    info->nNumberOfLinks = (DWORD)st.st_nlink;
    info->nFileIndexHigh = (DWORD)((uint64_t)st.st_ino >> 32);
    info->nFileIndexLow = (DWORD)st.st_ino;
    set_last_error(ERROR_SUCCESS);
    return TRUE;
}

#define FileIoPriorityHintInfo 12

/* Of the information classes only the I/O priority hint is taken: Linux has no I/O priority per
 * file, so a valid hint is accepted and has no effect. */
BOOL SetFileInformationByHandle(HANDLE hFile, int FileInformationClass, const void *lpFileInformation, DWORD dwBufferSize)
{
    if (handle_fd(hFile, NULL) < 0) return FALSE;
    if (FileInformationClass != FileIoPriorityHintInfo || lpFileInformation == NULL || dwBufferSize < sizeof(int32_t) ||
        *(const int32_t *)lpFileInformation < 0 || *(const int32_t *)lpFileInformation > 4) {
        set_last_error(ERROR_INVALID_PARAMETER);
        return FALSE;
    }
    set_last_error(ERROR_SUCCESS);
    return TRUE;
}

static int time_given(const FILETIME *ft)
{
    return ft != NULL && !(ft->dwLowDateTime == 0 && ft->dwHighDateTime == 0) &&
           !(ft->dwLowDateTime == 0xFFFFFFFF && ft->dwHighDateTime == 0xFFFFFFFF);
}

/* A time that is NULL, 0 or all ones stays as it is. */
BOOL SetFileTime(HANDLE hFile, const FILETIME *lpCreationTime, const FILETIME *lpLastAccessTime, const FILETIME *lpLastWriteTime)
{
    int flags;
    int fd = handle_fd(hFile, &flags);
    if (fd < 0) return FALSE;
    if ((flags & HANDLE_WRITE_ATTRIBUTES) == 0) { set_last_error(ERROR_ACCESS_DENIED); return FALSE; }
    struct timespec times[2] = { { 0, UTIME_OMIT }, { 0, UTIME_OMIT } };
    if (time_given(lpLastAccessTime)) times[0] = timespec_from(*lpLastAccessTime);
    if (time_given(lpLastWriteTime)) times[1] = timespec_from(*lpLastWriteTime);
    if (futimens(fd, times) != 0 || (time_given(lpCreationTime) && set_creation_time(fd, *lpCreationTime) != 0)) {
        set_last_error(error_from_errno(errno));
        return FALSE;
    }
    set_last_error(ERROR_SUCCESS);
    return TRUE;
}

/* No I/O runs in the background here, so there is none to cancel. */
BOOL CancelIo(HANDLE hFile)
{
    if (handle_fd(hFile, NULL) < 0) return FALSE;
    set_last_error(ERROR_SUCCESS);
    return TRUE;
}

#define FSCTL_ENUM_USN_DATA 0x900B3u
#define FSCTL_READ_USN_JOURNAL 0x900BBu
#define FSCTL_SET_SPARSE 0x900C4u
#define FSCTL_CREATE_USN_JOURNAL 0x900E7u
#define FSCTL_READ_FILE_USN_DATA 0x900EBu
#define FSCTL_WRITE_USN_CLOSE_RECORD 0x900EFu
#define FSCTL_QUERY_USN_JOURNAL 0x900F4u
#define FSCTL_DELETE_USN_JOURNAL 0x900F8u

/* Answers as a volume with no change journal whose file system can keep none; sparse files need
 * no marking on Linux; any other control code is one the file system does not take. */
BOOL DeviceIoControl(HANDLE hDevice, DWORD dwIoControlCode, void *lpInBuffer, DWORD nInBufferSize,
                     void *lpOutBuffer, DWORD nOutBufferSize, DWORD *lpBytesReturned, OVERLAPPED *lpOverlapped)
{
    (void)lpInBuffer; (void)nInBufferSize; (void)lpOutBuffer; (void)nOutBufferSize; (void)lpOverlapped;
    if (lpBytesReturned) *lpBytesReturned = 0;
    if (handle_fd(hDevice, NULL) < 0) return FALSE;
    switch (dwIoControlCode) {
    case FSCTL_SET_SPARSE:
        set_last_error(ERROR_SUCCESS);
        return TRUE;
    case FSCTL_QUERY_USN_JOURNAL: case FSCTL_READ_USN_JOURNAL: case FSCTL_ENUM_USN_DATA:
    case FSCTL_DELETE_USN_JOURNAL: case FSCTL_READ_FILE_USN_DATA: case FSCTL_WRITE_USN_CLOSE_RECORD:
        set_last_error(ERROR_JOURNAL_NOT_ACTIVE);
        return FALSE;
    default:                                        /* FSCTL_CREATE_USN_JOURNAL among them */
        set_last_error(ERROR_INVALID_FUNCTION);
        return FALSE;
    }
}
