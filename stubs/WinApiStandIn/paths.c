/* Windows API stand-in (Mono on Linux): Windows paths onto this machine's files (the rule in the
 * README), UTF-16 names to and from the UTF-8 names of Linux, and errno values as Windows error
 * codes. */
#include "winapi.h"
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>
#include <unistd.h>

static size_t utf16_len(const WCHAR *s)
{
    size_t n = 0;
    while (s[n]) n++;
    return n;
}

char *utf16_to_utf8(const WCHAR *s)
{
    size_t n = utf16_len(s), o = 0;
    char *out = malloc(n * 3 + 1);
    if (out == NULL) return NULL;
    for (size_t i = 0; i < n; i++) {
        uint32_t c = s[i];
        if (c >= 0xD800 && c <= 0xDBFF && i + 1 < n && s[i + 1] >= 0xDC00 && s[i + 1] <= 0xDFFF) {
            c = 0x10000 + ((c - 0xD800) << 10) + (s[i + 1] - 0xDC00);
            i++;
        } else if (c >= 0xD800 && c <= 0xDFFF) {
            c = 0xFFFD;                             /* a lone surrogate */
        }
        if (c < 0x80) {
            out[o++] = (char)c;
        } else if (c < 0x800) {
            out[o++] = (char)(0xC0 | (c >> 6));
            out[o++] = (char)(0x80 | (c & 0x3F));
        } else if (c < 0x10000) {
            out[o++] = (char)(0xE0 | (c >> 12));
            out[o++] = (char)(0x80 | ((c >> 6) & 0x3F));
            out[o++] = (char)(0x80 | (c & 0x3F));
        } else {
            out[o++] = (char)(0xF0 | (c >> 18));
            out[o++] = (char)(0x80 | ((c >> 12) & 0x3F));
            out[o++] = (char)(0x80 | ((c >> 6) & 0x3F));
            out[o++] = (char)(0x80 | (c & 0x3F));
        }
    }
    out[o] = 0;
    return out;
}

/* A byte that does not start a valid UTF-8 sequence becomes U+FFFD. */
int utf8_to_utf16(const char *s, WCHAR *out, int out_chars)
{
    const unsigned char *p = (const unsigned char *)s;
    int o = 0;
    while (*p) {
        uint32_t c;
        int len;
        if (p[0] < 0x80) { c = p[0]; len = 1; }
        else if ((p[0] & 0xE0) == 0xC0 && (p[1] & 0xC0) == 0x80) { c = ((p[0] & 0x1Fu) << 6) | (p[1] & 0x3F); len = 2; }
        else if ((p[0] & 0xF0) == 0xE0 && (p[1] & 0xC0) == 0x80 && (p[2] & 0xC0) == 0x80) {
            c = ((p[0] & 0x0Fu) << 12) | ((p[1] & 0x3Fu) << 6) | (p[2] & 0x3F); len = 3;
        } else if ((p[0] & 0xF8) == 0xF0 && (p[1] & 0xC0) == 0x80 && (p[2] & 0xC0) == 0x80 && (p[3] & 0xC0) == 0x80) {
            c = ((p[0] & 0x07u) << 18) | ((p[1] & 0x3Fu) << 12) | ((p[2] & 0x3Fu) << 6) | (p[3] & 0x3F); len = 4;
        } else { c = 0xFFFD; len = 1; }
        p += len;
        if (c >= 0x10000) {
            if (o + 2 >= out_chars) return -1;
            c -= 0x10000;
            out[o++] = (WCHAR)(0xD800 + (c >> 10));
            out[o++] = (WCHAR)(0xDC00 + (c & 0x3FF));
        } else {
            if (o + 1 >= out_chars) return -1;
            out[o++] = (WCHAR)c;
        }
    }
    if (o >= out_chars) return -1;
    out[o] = 0;
    return o;
}

/* \\?\ and \\.\ are dropped, \\?\UNC\server\share is \\server\share; backslashes become slashes;
 * a drive X: is the root /, and so is this computer's administrative share \\<computer>\X$; a doubled
 * slash at the start (another UNC path) is one. */
char *win_path(const WCHAR *path)
{
    if (path == NULL) return NULL;
    char *p = utf16_to_utf8(path);
    if (p == NULL) return NULL;
    for (char *c = p; *c; c++)
        if (*c == '\\') *c = '/';
    char *s = p;
    if (strncasecmp(s, "//?/UNC/", 8) == 0) { s += 6; s[0] = '/'; }   /* "//server/share" */
    else if (strncmp(s, "//?/", 4) == 0 || strncmp(s, "//./", 4) == 0) s += 4;
    /* \\<this computer>\X$ (the drive's administrative share) is the drive X: */
    char host[256];
    if (s[0] == '/' && s[1] == '/' && gethostname(host, sizeof host) == 0) {
        size_t h = strlen(host);
        char *d = s + 3 + h;
        if (strncasecmp(s + 2, host, h) == 0 && s[2 + h] == '/' && isalpha((unsigned char)d[0]) && d[1] == '$' && (d[2] == '/' || d[2] == 0)) {
            d[1] = ':';
            s = d;
        }
    }
    int drive = ((s[0] >= 'A' && s[0] <= 'Z') || (s[0] >= 'a' && s[0] <= 'z')) && s[1] == ':';
    if (drive) s += 2;
    while (s[0] == '/' && s[1] == '/') s++;
    char *out = malloc(strlen(s) + 2);
    if (out != NULL) {
        out[0] = 0;
        if (drive && s[0] != '/') strcpy(out, "/");
        strcat(out, s);
    }
    free(p);
    return out;
}

DWORD error_from_errno(int err)
{
    switch (err) {
    case 0: return ERROR_SUCCESS;
    case ENOENT: return ERROR_FILE_NOT_FOUND;
    case ENOTDIR: return ERROR_PATH_NOT_FOUND;
    case EACCES: case EPERM: case EISDIR: return ERROR_ACCESS_DENIED;
    case EEXIST: return ERROR_ALREADY_EXISTS;
    case ENOTEMPTY: return ERROR_DIR_NOT_EMPTY;
    case ENOSPC: case EDQUOT: return ERROR_DISK_FULL;
    case EROFS: return ERROR_WRITE_PROTECT;
    case EMFILE: case ENFILE: return ERROR_TOO_MANY_OPEN_FILES;
    case ENAMETOOLONG: return ERROR_FILENAME_EXCED_RANGE;
    case EBADF: return ERROR_INVALID_HANDLE;
    case EINVAL: return ERROR_INVALID_PARAMETER;
    case EXDEV: return ERROR_NOT_SAME_DEVICE;
    case EBUSY: return ERROR_BUSY;
    case ETXTBSY: return ERROR_SHARING_VIOLATION;
    case ELOOP: return ERROR_CANT_RESOLVE_FILENAME;
    case ENOMEM: return ERROR_NOT_ENOUGH_MEMORY;
    case EIO: return ERROR_IO_DEVICE;
    case EFBIG: return ERROR_FILE_TOO_LARGE;
    case ENOTSUP: return ERROR_NOT_SUPPORTED;
    default: return ERROR_GEN_FAILURE;
    }
}

/* Windows tells a missing file in an existing folder from a missing folder. */
DWORD not_found_error(const char *path)
{
    char *parent = strdup(path);
    if (parent == NULL) return ERROR_NOT_ENOUGH_MEMORY;
    size_t n = strlen(parent);
    while (n > 1 && parent[n - 1] == '/') parent[--n] = 0;
    char *slash = strrchr(parent, '/');
    DWORD code;
    if (slash == NULL) {
        code = ERROR_FILE_NOT_FOUND;               /* in the current folder */
    } else {
        if (slash == parent) slash[1] = 0; else *slash = 0;
        struct stat st;
        code = (stat(parent, &st) == 0 && S_ISDIR(st.st_mode)) ? ERROR_FILE_NOT_FOUND : ERROR_PATH_NOT_FOUND;
    }
    free(parent);
    return code;
}
