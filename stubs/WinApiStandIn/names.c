/* Windows API stand-in (Mono on Linux): kernel32's calls on files and folders by name, and the
 * folder listing (FindFirstFile, FindNextFile, FindClose). Names match the way Linux finds them
 * (case-sensitive); the listing's wildcards (* and ?) compare ASCII letters in either case, as
 * Windows does. */
#define _GNU_SOURCE
#include "winapi.h"
#include <dirent.h>
#include <fcntl.h>
#include <pthread.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/xattr.h>
#include <unistd.h>

#define MOVEFILE_REPLACE_EXISTING 0x1u
#define MOVEFILE_COPY_ALLOWED 0x2u
#define MOVEFILE_DELAY_UNTIL_REBOOT 0x4u
#define MOVEFILE_WRITE_THROUGH 0x8u

/* The path of a name, or NULL with the last error set. */
static char *path_of(const WCHAR *name)
{
    if (name == NULL || name[0] == 0) { set_last_error(ERROR_PATH_NOT_FOUND); return NULL; }
    char *path = win_path(name);
    if (path == NULL) set_last_error(ERROR_NOT_ENOUGH_MEMORY);
    return path;
}

static BOOL fail(char *path, DWORD code)
{
    free(path);
    set_last_error(code);
    return FALSE;
}

static BOOL done(char *path)
{
    free(path);
    set_last_error(ERROR_SUCCESS);
    return TRUE;
}

DWORD GetFileAttributesW(const WCHAR *lpFileName)
{
    char *path = path_of(lpFileName);
    struct stat st;
    if (path == NULL) return INVALID_FILE_ATTRIBUTES;
    if (stat(path, &st) != 0) {
        DWORD code = errno == ENOENT ? not_found_error(path) : error_from_errno(errno);
        fail(path, code);
        return INVALID_FILE_ATTRIBUTES;
    }
    DWORD attributes = file_attributes(path, -1, &st);
    done(path);
    return attributes;
}

BOOL SetFileAttributesW(const WCHAR *lpFileName, DWORD dwFileAttributes)
{
    char *path = path_of(lpFileName);
    struct stat st;
    if (path == NULL) return FALSE;
    if (stat(path, &st) != 0) return fail(path, errno == ENOENT ? not_found_error(path) : error_from_errno(errno));
    if (set_file_attributes(path, -1, &st, dwFileAttributes) != 0) return fail(path, error_from_errno(errno));
    return done(path);
}

typedef struct {
    DWORD dwFileAttributes;
    FILETIME ftCreationTime, ftLastAccessTime, ftLastWriteTime;
    DWORD nFileSizeHigh, nFileSizeLow;
} WIN32_FILE_ATTRIBUTE_DATA;

BOOL GetFileAttributesExW(const WCHAR *lpFileName, int fInfoLevelId, WIN32_FILE_ATTRIBUTE_DATA *data)
{
    if (fInfoLevelId != 0) { set_last_error(ERROR_INVALID_PARAMETER); return FALSE; }   /* GetFileExInfoStandard only */
    char *path = path_of(lpFileName);
    struct stat st;
    if (path == NULL) return FALSE;
    if (stat(path, &st) != 0) return fail(path, errno == ENOENT ? not_found_error(path) : error_from_errno(errno));
    data->dwFileAttributes = file_attributes(path, -1, &st);
    data->ftCreationTime = creation_time(path, -1, &st);
    data->ftLastAccessTime = filetime_from(st.st_atim);
    data->ftLastWriteTime = filetime_from(st.st_mtim);
    uint64_t size = S_ISDIR(st.st_mode) ? 0 : (uint64_t)st.st_size;
    data->nFileSizeHigh = (DWORD)(size >> 32);
    data->nFileSizeLow = (DWORD)size;
    return done(path);
}

/* A folder or a read-only file is not deleted. */
BOOL DeleteFileW(const WCHAR *lpFileName)
{
    char *path = path_of(lpFileName);
    struct stat st;
    if (path == NULL) return FALSE;
    if (lstat(path, &st) != 0) return fail(path, errno == ENOENT ? not_found_error(path) : error_from_errno(errno));
    if (S_ISDIR(st.st_mode) || (S_ISREG(st.st_mode) && (st.st_mode & S_IWUSR) == 0)) return fail(path, ERROR_ACCESS_DENIED);
    if (unlink(path) != 0) return fail(path, error_from_errno(errno));
    return done(path);
}

BOOL CreateDirectoryW(const WCHAR *lpPathName, void *lpSecurityAttributes)
{
    (void)lpSecurityAttributes;
    char *path = path_of(lpPathName);
    if (path == NULL) return FALSE;
    if (mkdir(path, 0777) != 0) return fail(path, errno == ENOENT ? ERROR_PATH_NOT_FOUND : error_from_errno(errno));
    return done(path);
}

/* A read-only folder is not removed. */
BOOL RemoveDirectoryW(const WCHAR *lpPathName)
{
    char *path = path_of(lpPathName);
    struct stat st;
    if (path == NULL) return FALSE;
    if (lstat(path, &st) != 0) return fail(path, errno == ENOENT ? not_found_error(path) : error_from_errno(errno));
    if (!S_ISDIR(st.st_mode)) return fail(path, ERROR_DIRECTORY);
    if (file_attributes(path, -1, &st) & FILE_ATTRIBUTE_READONLY) return fail(path, ERROR_ACCESS_DENIED);
    if (rmdir(path) != 0) return fail(path, errno == EEXIST ? ERROR_DIR_NOT_EMPTY : error_from_errno(errno));
    return done(path);
}

/* A file moved to another file system: its data, permissions, times and kept attributes. */
static int copy_file(const char *from, const char *to, const struct stat *st, int write_through)
{
    int in = open(from, O_RDONLY | O_CLOEXEC), out = -1, r = -1;
    if (in < 0) return -1;
    out = open(to, O_WRONLY | O_CREAT | O_TRUNC | O_CLOEXEC, st->st_mode & 07777);
    if (out >= 0) {
        char buffer[65536];
        ssize_t n;
        r = 0;
        while ((n = read(in, buffer, sizeof buffer)) != 0) {
            if (n < 0 && errno == EINTR) continue;
            if (n < 0 || write(out, buffer, n) != n) { r = -1; break; }
        }
        if (r == 0) {
            char value[16];
            const char *names[] = { "user.WinApiStandIn.attributes", "user.WinApiStandIn.creationtime" };
            for (int i = 0; i < 2; i++) {
                ssize_t len = fgetxattr(in, names[i], value, sizeof value);
                if (len > 0) fsetxattr(out, names[i], value, len, 0);
            }
            struct timespec times[2] = { st->st_atim, st->st_mtim };
            fchmod(out, st->st_mode & 07777);
            futimens(out, times);
            if (write_through) fsync(out);
        }
    }
    int saved = errno;
    if (out >= 0 && close(out) != 0 && r == 0) { r = -1; saved = errno; }
    close(in);
    if (r != 0 && out >= 0) unlink(to);
    errno = saved;
    return r;
}

BOOL MoveFileExW(const WCHAR *lpExistingFileName, const WCHAR *lpNewFileName, DWORD dwFlags)
{
    if (dwFlags & MOVEFILE_DELAY_UNTIL_REBOOT) { set_last_error(ERROR_NOT_SUPPORTED); return FALSE; }   /* nothing runs at start-up here */
    char *from = path_of(lpExistingFileName);
    if (from == NULL) return FALSE;
    char *to = path_of(lpNewFileName);
    if (to == NULL) return fail(from, ERROR_PATH_NOT_FOUND);
    struct stat sf, st;
    DWORD code = ERROR_SUCCESS;
    if (lstat(from, &sf) != 0) {
        code = errno == ENOENT ? not_found_error(from) : error_from_errno(errno);
    } else if (lstat(to, &st) == 0 && !(st.st_dev == sf.st_dev && st.st_ino == sf.st_ino)) {
        if ((dwFlags & MOVEFILE_REPLACE_EXISTING) == 0) code = ERROR_ALREADY_EXISTS;
        else if (S_ISDIR(st.st_mode) || S_ISDIR(sf.st_mode) || (st.st_mode & S_IWUSR) == 0) code = ERROR_ACCESS_DENIED;
    }
    if (code == ERROR_SUCCESS && rename(from, to) != 0) {
        if (errno == EXDEV && (dwFlags & MOVEFILE_COPY_ALLOWED) && S_ISREG(sf.st_mode)) {
            if (copy_file(from, to, &sf, (dwFlags & MOVEFILE_WRITE_THROUGH) != 0) != 0 || unlink(from) != 0) code = error_from_errno(errno);
        } else {
            code = errno == ENOENT ? ERROR_PATH_NOT_FOUND : error_from_errno(errno);
        }
    }
    free(to);
    if (code != ERROR_SUCCESS) return fail(from, code);
    return done(from);
}

typedef struct {
    DWORD dwFileAttributes;
    FILETIME ftCreationTime, ftLastAccessTime, ftLastWriteTime;
    DWORD nFileSizeHigh, nFileSizeLow, dwReserved0, dwReserved1;
    WCHAR cFileName[260];
    WCHAR cAlternateFileName[14];
} WIN32_FIND_DATAW;

typedef struct search {
    struct search *next;
    DIR *dir;
    int root;                                       /* a drive's root lists no "." and ".." */
    WCHAR mask[260];
} SEARCH;

static pthread_mutex_t searches_lock = PTHREAD_MUTEX_INITIALIZER;
static SEARCH *searches;

static WCHAR fold(WCHAR c) { return (c >= 'a' && c <= 'z') ? (WCHAR)(c - 32) : c; }

static int wild_match(const WCHAR *mask, const WCHAR *name)
{
    if (*mask == 0) return *name == 0;
    if (*mask == '*') return wild_match(mask + 1, name) || (*name && wild_match(mask, name + 1));
    if (*name == 0) return 0;
    if (*mask == '?' || fold(*mask) == fold(*name)) return wild_match(mask + 1, name + 1);
    return 0;
}

/* *.* is every name, and name.* also finds the name without an extension. */
static int name_matches(const WCHAR *mask, const WCHAR *name)
{
    size_t m = 0, n = 0;
    int dot = 0;
    while (mask[m]) m++;
    while (name[n]) { if (name[n] == '.') dot = 1; n++; }
    if ((m == 3 && mask[0] == '*' && mask[1] == '.' && mask[2] == '*') || wild_match(mask, name)) return 1;
    if (!dot && m >= 2 && mask[m - 2] == '.' && mask[m - 1] == '*' && n + 2 < 260) {
        WCHAR dotted[260];
        memcpy(dotted, name, n * sizeof(WCHAR));
        dotted[n] = '.';
        dotted[n + 1] = 0;
        return wild_match(mask, dotted);
    }
    return 0;
}

/* The next entry that the mask takes, or 0 at the end of the folder. */
static int next_entry(SEARCH *s, WIN32_FIND_DATAW *data)
{
    struct dirent *e;
    while ((e = readdir(s->dir)) != NULL) {
        if (s->root && (strcmp(e->d_name, ".") == 0 || strcmp(e->d_name, "..") == 0)) continue;
        WCHAR name[260];
        if (utf8_to_utf16(e->d_name, name, 260) < 0 || !name_matches(s->mask, name)) continue;
        struct stat st;
        int dfd = dirfd(s->dir);
        if (fstatat(dfd, e->d_name, &st, 0) != 0 && fstatat(dfd, e->d_name, &st, AT_SYMLINK_NOFOLLOW) != 0) continue;
        memset(data, 0, sizeof *data);
        int fd = openat(dfd, e->d_name, O_RDONLY | O_NONBLOCK | O_CLOEXEC);
        data->dwFileAttributes = file_attributes(NULL, fd, &st);
        data->ftCreationTime = creation_time(NULL, fd, &st);
        if (fd >= 0) close(fd);
        data->ftLastAccessTime = filetime_from(st.st_atim);
        data->ftLastWriteTime = filetime_from(st.st_mtim);
        uint64_t size = S_ISDIR(st.st_mode) ? 0 : (uint64_t)st.st_size;
        data->nFileSizeHigh = (DWORD)(size >> 32);
        data->nFileSizeLow = (DWORD)size;
        memcpy(data->cFileName, name, sizeof name);
        return 1;
    }
    return 0;
}

HANDLE FindFirstFileW(const WCHAR *lpFileName, WIN32_FIND_DATAW *lpFindFileData)
{
    char *path = path_of(lpFileName);
    if (path == NULL) return INVALID_HANDLE_VALUE;
    char *slash = strrchr(path, '/');
    const char *mask = slash ? slash + 1 : path;
    const char *folder = slash == NULL ? "." : slash == path ? "/" : path;
    if (slash && slash != path) *slash = 0;
    SEARCH *s = calloc(1, sizeof *s);
    DWORD code = ERROR_SUCCESS;
    if (s == NULL) code = ERROR_NOT_ENOUGH_MEMORY;
    else if (*mask == 0 || utf8_to_utf16(mask, s->mask, 260) < 0) code = ERROR_FILE_NOT_FOUND;
    else if ((s->dir = opendir(folder)) == NULL) code = (errno == ENOENT || errno == ENOTDIR) ? ERROR_PATH_NOT_FOUND : error_from_errno(errno);
    else {
        s->root = strcmp(folder, "/") == 0;
        if (!next_entry(s, lpFindFileData)) code = ERROR_FILE_NOT_FOUND;
    }
    free(path);
    if (code != ERROR_SUCCESS) {
        if (s && s->dir) closedir(s->dir);
        free(s);
        set_last_error(code);
        return INVALID_HANDLE_VALUE;
    }
    pthread_mutex_lock(&searches_lock);
    s->next = searches;
    searches = s;
    pthread_mutex_unlock(&searches_lock);
    set_last_error(ERROR_SUCCESS);
    return (HANDLE)s;
}

static SEARCH *find_search(HANDLE h, int unlink_it)
{
    pthread_mutex_lock(&searches_lock);
    SEARCH **p = &searches;
    while (*p && (HANDLE)*p != h) p = &(*p)->next;
    SEARCH *s = *p;
    if (s && unlink_it) *p = s->next;
    pthread_mutex_unlock(&searches_lock);
    if (s == NULL) set_last_error(ERROR_INVALID_HANDLE);
    return s;
}

BOOL FindNextFileW(HANDLE hFindFile, WIN32_FIND_DATAW *lpFindFileData)
{
    SEARCH *s = find_search(hFindFile, 0);
    if (s == NULL) return FALSE;
    if (!next_entry(s, lpFindFileData)) { set_last_error(ERROR_NO_MORE_FILES); return FALSE; }
    set_last_error(ERROR_SUCCESS);
    return TRUE;
}

BOOL FindClose(HANDLE hFindFile)
{
    SEARCH *s = find_search(hFindFile, 1);
    if (s == NULL) return FALSE;
    closedir(s->dir);
    free(s);
    set_last_error(ERROR_SUCCESS);
    return TRUE;
}
