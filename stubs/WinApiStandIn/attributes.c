/* Windows API stand-in (Mono on Linux): a file's Windows attributes and creation time.
 * READONLY is the owner's write permission of a file, DIRECTORY is the file type. The attributes
 * that Linux has no place for (hidden, system, archive, temporary, offline, not content indexed,
 * and a folder's read-only) and a creation time that was set are kept in the file's extended
 * attributes user.WinApiStandIn.attributes and user.WinApiStandIn.creationtime. A file without
 * them has the archive attribute (Windows gives it to every new file) and its birth time (or,
 * where the file system keeps none, its last write time) as creation time. On a file system
 * without user extended attributes those values are not kept. */
#define _GNU_SOURCE
#include "winapi.h"
#include <fcntl.h>
#include <string.h>
#include <sys/xattr.h>

#define XATTR_ATTRIBUTES "user.WinApiStandIn.attributes"
#define XATTR_CREATION "user.WinApiStandIn.creationtime"
/* hidden, system, archive, temporary, offline, not content indexed */
#define KEPT_ATTRIBUTES 0x3126u
#define FILETIME_UNIX_EPOCH 116444736000000000LL

FILETIME filetime_from(struct timespec ts)
{
    int64_t t = (int64_t)ts.tv_sec * 10000000LL + ts.tv_nsec / 100 + FILETIME_UNIX_EPOCH;
    FILETIME ft = { (DWORD)(t & 0xFFFFFFFF), (DWORD)((uint64_t)t >> 32) };
    return ft;
}

struct timespec timespec_from(FILETIME ft)
{
    int64_t t = (int64_t)(((uint64_t)ft.dwHighDateTime << 32) | ft.dwLowDateTime) - FILETIME_UNIX_EPOCH;
    struct timespec ts;
    ts.tv_sec = t / 10000000LL;
    ts.tv_nsec = (long)(t % 10000000LL) * 100;
    if (ts.tv_nsec < 0) { ts.tv_nsec += 1000000000L; ts.tv_sec--; }
    return ts;
}

static ssize_t get_kept(const char *path, int fd, const char *name, void *value, size_t size)
{
    if (fd < 0 && path == NULL) { errno = EBADF; return -1; }   /* a file that could not be opened */
    return fd >= 0 ? fgetxattr(fd, name, value, size) : getxattr(path, name, value, size);
}

static int set_kept(const char *path, int fd, const char *name, const void *value, size_t size)
{
    int r = fd >= 0 ? fsetxattr(fd, name, value, size, 0) : setxattr(path, name, value, size, 0);
    if (r != 0 && (errno == ENOTSUP || errno == EOPNOTSUPP)) r = 0;   /* not kept here */
    return r;
}

DWORD file_attributes(const char *path, int fd, const struct stat *st)
{
    DWORD attributes = 0, kept;
    int dir = S_ISDIR(st->st_mode);
    if (dir) attributes |= FILE_ATTRIBUTE_DIRECTORY;
    else if ((st->st_mode & S_IWUSR) == 0) attributes |= FILE_ATTRIBUTE_READONLY;
    if (get_kept(path, fd, XATTR_ATTRIBUTES, &kept, sizeof kept) == (ssize_t)sizeof kept)
        attributes |= kept & (KEPT_ATTRIBUTES | (dir ? FILE_ATTRIBUTE_READONLY : 0));
    else if (!dir)
        attributes |= FILE_ATTRIBUTE_ARCHIVE;
    return attributes == 0 ? FILE_ATTRIBUTE_NORMAL : attributes;
}

int set_file_attributes(const char *path, int fd, const struct stat *st, DWORD attributes)
{
    int dir = S_ISDIR(st->st_mode);
    if (!dir) {
        mode_t mode = (attributes & FILE_ATTRIBUTE_READONLY) ? (st->st_mode & ~0222) : (st->st_mode | S_IWUSR);
        if ((mode & 07777) != (st->st_mode & 07777)) {
            int r = fd >= 0 ? fchmod(fd, mode & 07777) : chmod(path, mode & 07777);
            if (r != 0) return -1;
        }
    }
    DWORD kept = attributes & (KEPT_ATTRIBUTES | (dir ? FILE_ATTRIBUTE_READONLY : 0));
    return set_kept(path, fd, XATTR_ATTRIBUTES, &kept, sizeof kept);
}

void mark_archive(int fd)
{
    DWORD kept;
    if (fgetxattr(fd, XATTR_ATTRIBUTES, &kept, sizeof kept) == (ssize_t)sizeof kept && (kept & FILE_ATTRIBUTE_ARCHIVE) == 0) {
        kept |= FILE_ATTRIBUTE_ARCHIVE;
        set_kept(NULL, fd, XATTR_ATTRIBUTES, &kept, sizeof kept);
    }
}

FILETIME creation_time(const char *path, int fd, const struct stat *st)
{
    FILETIME ft;
    if (get_kept(path, fd, XATTR_CREATION, &ft, sizeof ft) == (ssize_t)sizeof ft) return ft;
    struct statx sx;
    int r = fd >= 0 ? statx(fd, "", AT_EMPTY_PATH, STATX_BTIME, &sx) : path ? statx(AT_FDCWD, path, 0, STATX_BTIME, &sx) : -1;
    if (r == 0 && (sx.stx_mask & STATX_BTIME)) {
        struct timespec ts = { sx.stx_btime.tv_sec, sx.stx_btime.tv_nsec };
        return filetime_from(ts);
    }
    return filetime_from(st->st_mtim);
}

int set_creation_time(int fd, FILETIME ft)
{
    return set_kept(NULL, fd, XATTR_CREATION, &ft, sizeof ft);
}
