/* Windows API stand-in (Mono on Linux): kernel32's volume information. A volume is the file system
 * that holds the path; its serial number is the device number that GetFileInformationByHandle
 * also gives, its name the file system's Linux name, and it has no label. */
#include "winapi.h"
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <sys/statfs.h>
#include <sys/statvfs.h>
#include <unistd.h>

#define ERROR_BAD_LENGTH 24
#define DRIVE_NO_ROOT_DIR 1
#define DRIVE_FIXED 3
#define DRIVE_REMOTE 4
#define DRIVE_CDROM 5
#define DRIVE_RAMDISK 6
#define FILE_CASE_SENSITIVE_SEARCH 0x1u
#define FILE_CASE_PRESERVED_NAMES 0x2u
#define FILE_UNICODE_ON_DISK 0x4u
#define FILE_SUPPORTS_SPARSE_FILES 0x40u
#define FILE_READ_ONLY_VOLUME 0x80000u
#define FILE_SUPPORTS_HARD_LINKS 0x400000u

static const struct { unsigned long magic; const char *name; int drive; } file_systems[] = {
    { 0xEF53, "ext4", DRIVE_FIXED }, { 0x58465342, "xfs", DRIVE_FIXED }, { 0x9123683E, "btrfs", DRIVE_FIXED },
    { 0x2FC12FC1, "zfs", DRIVE_FIXED }, { 0xF2F52010, "f2fs", DRIVE_FIXED }, { 0x794C7630, "overlay", DRIVE_FIXED },
    { 0x7366746E, "NTFS", DRIVE_FIXED }, { 0x4D44, "FAT32", DRIVE_FIXED }, { 0x2011BAB0, "exFAT", DRIVE_FIXED },
    { 0x73717368, "squashfs", DRIVE_FIXED }, { 0x65735546, "fuse", DRIVE_FIXED },
    { 0x01021994, "tmpfs", DRIVE_RAMDISK }, { 0x858458F6, "ramfs", DRIVE_RAMDISK },
    { 0x9660, "CDFS", DRIVE_CDROM }, { 0x15013346, "UDF", DRIVE_CDROM },
    { 0x6969, "nfs", DRIVE_REMOTE }, { 0x517B, "smbfs", DRIVE_REMOTE }, { 0xFF534D42, "cifs", DRIVE_REMOTE },
    { 0xFE534D42, "smb2", DRIVE_REMOTE }, { 0x01021997, "9p", DRIVE_REMOTE }, { 0x5346414F, "afs", DRIVE_REMOTE },
};

static int file_system(unsigned long magic)
{
    for (size_t i = 0; i < sizeof file_systems / sizeof file_systems[0]; i++)
        if (file_systems[i].magic == (magic & 0xFFFFFFFFul)) return (int)i;
    return -1;
}

/* NULL is the current folder. */
static char *volume_path(const WCHAR *root)
{
    char *path = root ? win_path(root) : getcwd(NULL, 0);
    if (path == NULL) set_last_error(ERROR_NOT_ENOUGH_MEMORY);
    return path;
}

BOOL GetDiskFreeSpaceExW(const WCHAR *lpDirectoryName, uint64_t *lpFreeBytesAvailable, uint64_t *lpTotalNumberOfBytes,
                         uint64_t *lpTotalNumberOfFreeBytes)
{
    char *path = volume_path(lpDirectoryName);
    struct stat st;
    struct statvfs vs;
    if (path == NULL) return FALSE;
    DWORD code = ERROR_SUCCESS;
    if (stat(path, &st) != 0) code = (errno == ENOENT || errno == ENOTDIR) ? ERROR_PATH_NOT_FOUND : error_from_errno(errno);
    else if (!S_ISDIR(st.st_mode)) code = ERROR_DIRECTORY;
    else if (statvfs(path, &vs) != 0) code = error_from_errno(errno);
    free(path);
    if (code != ERROR_SUCCESS) { set_last_error(code); return FALSE; }
    if (lpFreeBytesAvailable) *lpFreeBytesAvailable = (uint64_t)vs.f_bavail * vs.f_frsize;
    if (lpTotalNumberOfBytes) *lpTotalNumberOfBytes = (uint64_t)vs.f_blocks * vs.f_frsize;
    if (lpTotalNumberOfFreeBytes) *lpTotalNumberOfFreeBytes = (uint64_t)vs.f_bfree * vs.f_frsize;
    set_last_error(ERROR_SUCCESS);
    return TRUE;
}

/* A folder that does not exist is no root; the others are as their file system is. */
DWORD GetDriveTypeW(const WCHAR *lpRootPathName)
{
    char *path = volume_path(lpRootPathName);
    struct stat st;
    struct statfs fs;
    DWORD type = DRIVE_NO_ROOT_DIR;
    if (path == NULL) return type;
    if (stat(path, &st) == 0 && S_ISDIR(st.st_mode) && statfs(path, &fs) == 0) {
        int i = file_system((unsigned long)fs.f_type);
        type = i < 0 ? DRIVE_FIXED : (DWORD)file_systems[i].drive;
    }
    free(path);
    set_last_error(ERROR_SUCCESS);
    return type;
}

static int put_name(const char *name, WCHAR *buffer, DWORD size)
{
    return buffer == NULL || utf8_to_utf16(name, buffer, (int)size) >= 0;
}

/* The root is written with its trailing backslash, as Windows requires. */
BOOL GetVolumeInformationW(const WCHAR *lpRootPathName, WCHAR *lpVolumeNameBuffer, DWORD nVolumeNameSize, DWORD *lpVolumeSerialNumber,
                           DWORD *lpMaximumComponentLength, DWORD *lpFileSystemFlags, WCHAR *lpFileSystemNameBuffer, DWORD nFileSystemNameSize)
{
    if (lpRootPathName) {
        size_t n = 0;
        while (lpRootPathName[n]) n++;
        if (n == 0 || (lpRootPathName[n - 1] != '\\' && lpRootPathName[n - 1] != '/')) { set_last_error(ERROR_INVALID_NAME); return FALSE; }
    }
    char *path = volume_path(lpRootPathName);
    struct stat st;
    struct statfs fs;
    struct statvfs vs;
    if (path == NULL) return FALSE;
    int ok = stat(path, &st) == 0 && statfs(path, &fs) == 0 && statvfs(path, &vs) == 0;
    DWORD code = ok ? ERROR_SUCCESS : (errno == ENOENT || errno == ENOTDIR) ? ERROR_PATH_NOT_FOUND : error_from_errno(errno);
    free(path);
    if (!ok) { set_last_error(code); return FALSE; }
    int i = file_system((unsigned long)fs.f_type);
    char unknown[24];
    const char *name = unknown;
    if (i >= 0) name = file_systems[i].name;
    else snprintf(unknown, sizeof unknown, "0x%lx", (unsigned long)fs.f_type);
    if (!put_name("", lpVolumeNameBuffer, nVolumeNameSize) || !put_name(name, lpFileSystemNameBuffer, nFileSystemNameSize)) {
        set_last_error(ERROR_BAD_LENGTH);
        return FALSE;
    }
    DWORD flags = FILE_CASE_SENSITIVE_SEARCH | FILE_CASE_PRESERVED_NAMES | FILE_UNICODE_ON_DISK;
    int plain = i >= 0 && (strcmp(name, "FAT32") == 0 || strcmp(name, "exFAT") == 0 || file_systems[i].drive == DRIVE_CDROM);
    if (!plain) flags |= FILE_SUPPORTS_SPARSE_FILES | FILE_SUPPORTS_HARD_LINKS;
    if (vs.f_flag & ST_RDONLY) flags |= FILE_READ_ONLY_VOLUME;
    if (lpVolumeSerialNumber) *lpVolumeSerialNumber = (DWORD)st.st_dev;
    if (lpMaximumComponentLength) *lpMaximumComponentLength = (DWORD)fs.f_namelen;
    if (lpFileSystemFlags) *lpFileSystemFlags = flags;
    set_last_error(ERROR_SUCCESS);
    return TRUE;
}
