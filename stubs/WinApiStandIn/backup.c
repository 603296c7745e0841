/* Windows API stand-in (Mono on Linux): kernel32's backup reading and writing, data stream only.
 * BackupRead gives a file as one BACKUP_DATA stream (a WIN32_STREAM_ID header of 20 bytes, no
 * name, then the file's bytes) and a folder as no stream; a call never passes the end of a
 * stream. BackupSeek skips data of the current stream. BackupWrite writes the data of BACKUP_DATA
 * and BACKUP_SPARSE_BLOCK streams into the file and passes over the other streams (security,
 * alternate data, extended attributes, ...), which Linux has no place for. The reads and writes
 * go at the context's own offsets, not through the handle's file pointer. */
#include "winapi.h"
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <unistd.h>

#define BACKUP_DATA 1
#define BACKUP_SPARSE_BLOCK 9
#define STREAM_HEADER 20

typedef struct {
    /* reading */
    unsigned char header[STREAM_HEADER];
    int header_pos;                                 /* header bytes given */
    int streams;                                    /* 1: the data stream, 0: none (a folder) */
    uint64_t size, pos;                             /* the data stream's size and the bytes given or skipped */
    /* writing */
    unsigned char in_header[STREAM_HEADER];
    int in_header_have;
    uint32_t in_id, in_name_left;
    uint64_t in_left;                               /* data bytes of the stream still to come */
    uint64_t in_offset;                             /* where the next data byte goes */
    unsigned char sparse_offset[8];
    int sparse_offset_have;
} BACKUP_CONTEXT;

static BACKUP_CONTEXT *context_of(void **lpContext)
{
    if (*lpContext == NULL) *lpContext = calloc(1, sizeof(BACKUP_CONTEXT));
    if (*lpContext == NULL) set_last_error(ERROR_NOT_ENOUGH_MEMORY);
    return *lpContext;
}

static BOOL end_context(void **lpContext, DWORD *count)
{
    free(*lpContext);
    *lpContext = NULL;
    if (count) *count = 0;
    set_last_error(ERROR_SUCCESS);
    return TRUE;
}

BOOL BackupRead(HANDLE hFile, unsigned char *lpBuffer, DWORD nNumberOfBytesToRead, DWORD *lpNumberOfBytesRead,
                BOOL bAbort, BOOL bProcessSecurity, void **lpContext)
{
    (void)bProcessSecurity;
    int flags;
    if (bAbort) return end_context(lpContext, lpNumberOfBytesRead);
    if (lpNumberOfBytesRead) *lpNumberOfBytesRead = 0;
    int fd = handle_fd(hFile, &flags);
    if (fd < 0) return FALSE;
    if ((flags & (HANDLE_READ | HANDLE_DIRECTORY)) == 0) { set_last_error(ERROR_ACCESS_DENIED); return FALSE; }
    int fresh = *lpContext == NULL;
    BACKUP_CONTEXT *c = context_of(lpContext);
    if (c == NULL) return FALSE;
    if (fresh) {
        struct stat st;
        if (fstat(fd, &st) != 0) { set_last_error(error_from_errno(errno)); return FALSE; }
        c->streams = S_ISREG(st.st_mode);
        c->size = (uint64_t)st.st_size;
        uint32_t id = BACKUP_DATA, attributes = 0, name_size = 0;
        memcpy(c->header, &id, 4);
        memcpy(c->header + 4, &attributes, 4);
        memcpy(c->header + 8, &c->size, 8);
        memcpy(c->header + 16, &name_size, 4);
    }
    DWORD given = 0;
    if (c->streams) {
        while (given < nNumberOfBytesToRead && c->header_pos < STREAM_HEADER)
            lpBuffer[given++] = c->header[c->header_pos++];
        while (given < nNumberOfBytesToRead && c->pos < c->size) {
            uint64_t want = c->size - c->pos;
            if (want > nNumberOfBytesToRead - given) want = nNumberOfBytesToRead - given;
            ssize_t n = pread(fd, lpBuffer + given, (size_t)want, (off_t)c->pos);
            if (n < 0 && errno == EINTR) continue;
            if (n < 0) { set_last_error(error_from_errno(errno)); return FALSE; }
            if (n == 0) { c->size = c->pos; break; }   /* the file became shorter */
            given += (DWORD)n;
            c->pos += (uint64_t)n;
        }
        if (c->header_pos == STREAM_HEADER && c->pos == c->size) c->streams = 0;   /* the stream is given */
    }
    if (lpNumberOfBytesRead) *lpNumberOfBytesRead = given;
    set_last_error(ERROR_SUCCESS);
    return TRUE;
}

/* Skips data of the current stream; a seek beyond its end stops there and fails with ERROR_SEEK. */
BOOL BackupSeek(HANDLE hFile, DWORD dwLowBytesToSeek, DWORD dwHighBytesToSeek, DWORD *lpdwLowByteSeeked,
                DWORD *lpdwHighByteSeeked, void **lpContext)
{
    *lpdwLowByteSeeked = 0;
    *lpdwHighByteSeeked = 0;
    if (handle_fd(hFile, NULL) < 0) return FALSE;
    BACKUP_CONTEXT *c = *lpContext;
    if (c == NULL || !c->streams || c->header_pos < STREAM_HEADER) { set_last_error(ERROR_SEEK); return FALSE; }
    uint64_t want = ((uint64_t)dwHighBytesToSeek << 32) | dwLowBytesToSeek, skip = c->size - c->pos;
    if (skip > want) skip = want;
    c->pos += skip;
    *lpdwLowByteSeeked = (DWORD)skip;
    *lpdwHighByteSeeked = (DWORD)(skip >> 32);
    if (c->pos == c->size) c->streams = 0;
    if (skip < want) { set_last_error(ERROR_SEEK); return FALSE; }
    set_last_error(ERROR_SUCCESS);
    return TRUE;
}

BOOL BackupWrite(HANDLE hFile, const unsigned char *lpBuffer, DWORD nNumberOfBytesToWrite, DWORD *lpNumberOfBytesWritten,
                 BOOL bAbort, BOOL bProcessSecurity, void **lpContext)
{
    (void)bProcessSecurity;
    int flags;
    if (bAbort) return end_context(lpContext, lpNumberOfBytesWritten);
    if (lpNumberOfBytesWritten) *lpNumberOfBytesWritten = 0;
    int fd = handle_fd(hFile, &flags);
    if (fd < 0) return FALSE;
    if ((flags & (HANDLE_WRITE | HANDLE_WRITE_ATTRIBUTES)) == 0) { set_last_error(ERROR_ACCESS_DENIED); return FALSE; }
    BACKUP_CONTEXT *c = context_of(lpContext);
    if (c == NULL) return FALSE;
    DWORD used = 0;
    while (used < nNumberOfBytesToWrite) {
        if (c->in_header_have < STREAM_HEADER) {           /* a stream's header */
            c->in_header[c->in_header_have++] = lpBuffer[used++];
            if (c->in_header_have == STREAM_HEADER) {
                memcpy(&c->in_id, c->in_header, 4);
                memcpy(&c->in_left, c->in_header + 8, 8);
                memcpy(&c->in_name_left, c->in_header + 16, 4);
                c->sparse_offset_have = 0;
                if (c->in_id == BACKUP_DATA && !(flags & HANDLE_DIRECTORY)) {
                    /* the file's data is the stream */
                    if ((flags & HANDLE_WRITE) == 0) { set_last_error(ERROR_ACCESS_DENIED); break; }
                    if (ftruncate(fd, (off_t)c->in_left) != 0) { set_last_error(error_from_errno(errno)); break; }
                    c->in_offset = 0;
                }
            }
            continue;
        }
        if (c->in_name_left > 0) {                           /* its name */
            DWORD n = nNumberOfBytesToWrite - used < c->in_name_left ? nNumberOfBytesToWrite - used : c->in_name_left;
            used += n;
            c->in_name_left -= n;
            continue;
        }
        if (c->in_left > 0 && c->in_id == BACKUP_SPARSE_BLOCK && c->sparse_offset_have < 8) {
            c->sparse_offset[c->sparse_offset_have++] = lpBuffer[used++];   /* the block's offset */
            c->in_left--;
            if (c->sparse_offset_have == 8) memcpy(&c->in_offset, c->sparse_offset, 8);
            continue;
        }
        uint64_t n = nNumberOfBytesToWrite - used;
        if (n > c->in_left) n = c->in_left;
        if (n > 0 && (c->in_id == BACKUP_DATA || c->in_id == BACKUP_SPARSE_BLOCK) && !(flags & HANDLE_DIRECTORY)) {
            if ((flags & HANDLE_WRITE) == 0) { set_last_error(ERROR_ACCESS_DENIED); break; }
            ssize_t w = pwrite(fd, lpBuffer + used, (size_t)n, (off_t)c->in_offset);
            if (w < 0 && errno == EINTR) continue;
            if (w < 0) { set_last_error(error_from_errno(errno)); break; }
            n = (uint64_t)w;
            c->in_offset += n;
            if ((flags & HANDLE_WRITTEN) == 0) { mark_archive(fd); handle_set_flags(fd, HANDLE_WRITTEN); flags |= HANDLE_WRITTEN; }
        }
        used += (DWORD)n;
        c->in_left -= n;
        if (c->in_left == 0) c->in_header_have = 0;         /* the next stream */
    }
    if (lpNumberOfBytesWritten) *lpNumberOfBytesWritten = used;
    if (used < nNumberOfBytesToWrite) return FALSE;
    set_last_error(ERROR_SUCCESS);
    return TRUE;
}
