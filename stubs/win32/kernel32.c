/*
 * Stand-in for kernel32.dll's file functions on Linux (part of AFPexplorer's Windows-DLL
 * stand-in, named in the README). modFileAPI opens, reads, writes, seeks,
 * sizes and closes files through CreateFileW, ReadFile, WriteFile, SetFilePointerEx,
 * GetFileSizeEx, SetEndOfFile and CloseHandle; these do the same work with POSIX calls.
 * A handle is the file descriptor plus HANDLE_BASE, so it never falls among modFileAPI's
 * memory-file numbers (below 64); INVALID_HANDLE_VALUE (-1) reports a failed open.
 */
#define _FILE_OFFSET_BITS 64
#include <errno.h>
#include <fcntl.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <unistd.h>

#define HANDLE_BASE 0x1000
#define INVALID_HANDLE_VALUE ((intptr_t)-1)
#define GENERIC_READ 0x80000000u
#define GENERIC_WRITE 0x40000000u

enum { CREATE_NEW = 1, CREATE_ALWAYS = 2, OPEN_EXISTING = 3, OPEN_ALWAYS = 4, TRUNCATE_EXISTING = 5 };

static int handle_fd(intptr_t h)
{
    if (h < HANDLE_BASE || h >= HANDLE_BASE + 0x100000) return -1;
    return (int)(h - HANDLE_BASE);
}

/* Code point i of the name and the index after it: UTF-16 units or 8-bit (UTF-8) bytes. */
static uint32_t name_char(const void *name, int wide, size_t *i)
{
    if (!wide) return ((const unsigned char *)name)[(*i)++];
    const uint16_t *w = name;
    uint32_t c = w[(*i)++];
    if (c >= 0xD800 && c < 0xDC00 && w[*i] >= 0xDC00 && w[*i] < 0xE000)
        c = 0x10000 + ((c - 0xD800) << 10) + (w[(*i)++] - 0xDC00);
    return c;
}

/*
 * The file name as a Linux path in UTF-8: drops the "\\?\" or "\\?\UNC\" prefix that
 * FileAPI_GetUNCfileName adds and turns '\' into '/'. The Declare says Unicode, but Mono passes
 * a Declare's ByVal String (VBByRefStr) as 8-bit UTF-8 text, while .NET passes UTF-16: a first
 * character that is ASCII followed by a zero byte marks UTF-16.
 */
static char *path_from_name(const void *name)
{
    const unsigned char *b = name;
    int wide = b[0] != 0 && b[1] == 0;
    size_t n = 0, i = 0, o = 0, j;
    static const char unc[] = "\\\\?\\UNC\\";
    while (wide ? ((const uint16_t *)name)[n] : b[n]) n++;
    char *s = malloc(n * 3 + 3);
    if (!s) return NULL;
    for (j = 0; j < 8 && j < n; j++) {
        size_t k = j;
        uint32_t c = name_char(name, wide, &k);
        if ((j >= 4 ? (c & ~32u) : c) != (uint32_t)unc[j]) break;
    }
    if (j == 8) {
        i = 8;
        s[o++] = '/';
        s[o++] = '/';
    } else if (j >= 4) {
        i = 4;
    }
    while (i < n) {
        uint32_t c = name_char(name, wide, &i);
        if (c == '\\') c = '/';
        if (!wide || c < 0x80) {
            s[o++] = (char)c;
        } else if (c < 0x800) {
            s[o++] = (char)(0xC0 | (c >> 6));
            s[o++] = (char)(0x80 | (c & 0x3F));
        } else if (c < 0x10000) {
            s[o++] = (char)(0xE0 | (c >> 12));
            s[o++] = (char)(0x80 | ((c >> 6) & 0x3F));
            s[o++] = (char)(0x80 | (c & 0x3F));
        } else {
            s[o++] = (char)(0xF0 | (c >> 18));
            s[o++] = (char)(0x80 | ((c >> 12) & 0x3F));
            s[o++] = (char)(0x80 | ((c >> 6) & 0x3F));
            s[o++] = (char)(0x80 | (c & 0x3F));
        }
    }
    s[o] = 0;
    return s;
}

intptr_t CreateFileW(const void *lpFileName, uint32_t dwDesiredAccess, uint32_t dwShareMode,
                     void *lpSecurityAttributes, uint32_t dwCreationDisposition,
                     uint32_t dwFlagsAndAttributes, intptr_t hTemplateFile)
{
    int flags, fd;
    struct stat st;
    char *path;
    (void)dwShareMode; (void)lpSecurityAttributes; (void)dwFlagsAndAttributes; (void)hTemplateFile;

    if (!lpFileName) return INVALID_HANDLE_VALUE;
    if ((dwDesiredAccess & GENERIC_READ) && (dwDesiredAccess & GENERIC_WRITE)) flags = O_RDWR;
    else if (dwDesiredAccess & GENERIC_WRITE) flags = O_WRONLY;
    else flags = O_RDONLY;
    switch (dwCreationDisposition) {
    case CREATE_NEW: flags |= O_CREAT | O_EXCL; break;
    case CREATE_ALWAYS: flags |= O_CREAT | O_TRUNC; break;
    case OPEN_EXISTING: break;
    case OPEN_ALWAYS: flags |= O_CREAT; break;
    case TRUNCATE_EXISTING: flags |= O_TRUNC; break;
    default: return INVALID_HANDLE_VALUE;
    }
    path = path_from_name(lpFileName);
    if (!path) return INVALID_HANDLE_VALUE;
    fd = open(path, flags | O_CLOEXEC, 0666);
    free(path);
    if (fd < 0) return INVALID_HANDLE_VALUE;
    /* CreateFile opens no directory without FILE_FLAG_BACKUP_SEMANTICS. */
    if (fstat(fd, &st) != 0 || S_ISDIR(st.st_mode)) {
        close(fd);
        return INVALID_HANDLE_VALUE;
    }
    return (intptr_t)fd + HANDLE_BASE;
}

int32_t ReadFile(intptr_t hFile, void *lpBuffer, uint32_t nNumberOfBytesToRead,
                 uint32_t *lpNumberOfBytesRead, void *lpOverlapped)
{
    int fd = handle_fd(hFile);
    size_t done = 0;
    (void)lpOverlapped;
    if (lpNumberOfBytesRead) *lpNumberOfBytesRead = 0;
    if (fd < 0) return 0;
    while (done < nNumberOfBytesToRead) {
        ssize_t r = read(fd, (char *)lpBuffer + done, nNumberOfBytesToRead - done);
        if (r < 0 && errno == EINTR) continue;
        if (r < 0) return 0;
        if (r == 0) break; /* end of file: success with fewer bytes, as on Windows */
        done += (size_t)r;
    }
    if (lpNumberOfBytesRead) *lpNumberOfBytesRead = (uint32_t)done;
    return 1;
}

int32_t WriteFile(intptr_t hFile, const void *lpBuffer, uint32_t nNumberOfBytesToWrite,
                  uint32_t *lpNumberOfBytesWritten, void *lpOverlapped)
{
    int fd = handle_fd(hFile);
    size_t done = 0;
    (void)lpOverlapped;
    if (lpNumberOfBytesWritten) *lpNumberOfBytesWritten = 0;
    if (fd < 0) return 0;
    while (done < nNumberOfBytesToWrite) {
        ssize_t r = write(fd, (const char *)lpBuffer + done, nNumberOfBytesToWrite - done);
        if (r < 0 && errno == EINTR) continue;
        if (r <= 0) {
            if (lpNumberOfBytesWritten) *lpNumberOfBytesWritten = (uint32_t)done;
            return 0;
        }
        done += (size_t)r;
    }
    if (lpNumberOfBytesWritten) *lpNumberOfBytesWritten = (uint32_t)done;
    return 1;
}

/* dwMoveMethod: FILE_BEGIN 0, FILE_CURRENT 1, FILE_END 2. */
int32_t SetFilePointerEx(intptr_t hFile, int64_t liDistanceToMove, int64_t *lpNewFilePointer,
                         uint32_t dwMoveMethod)
{
    int fd = handle_fd(hFile);
    int whence;
    off_t pos;
    if (fd < 0) return 0;
    switch (dwMoveMethod) {
    case 0: whence = SEEK_SET; break;
    case 1: whence = SEEK_CUR; break;
    case 2: whence = SEEK_END; break;
    default: return 0;
    }
    pos = lseek(fd, (off_t)liDistanceToMove, whence);
    if (pos < 0) return 0;
    if (lpNewFilePointer) *lpNewFilePointer = (int64_t)pos;
    return 1;
}

int32_t GetFileSizeEx(intptr_t hFile, int64_t *lpFileSize)
{
    int fd = handle_fd(hFile);
    struct stat st;
    if (fd < 0 || !lpFileSize || fstat(fd, &st) != 0) return 0;
    *lpFileSize = (int64_t)st.st_size;
    return 1;
}

/* Ends (or extends) the file at the current file pointer. */
int32_t SetEndOfFile(intptr_t hFile)
{
    int fd = handle_fd(hFile);
    off_t pos;
    if (fd < 0) return 0;
    pos = lseek(fd, 0, SEEK_CUR);
    if (pos < 0 || ftruncate(fd, pos) != 0) return 0;
    return 1;
}

int32_t CloseHandle(intptr_t hObject)
{
    int fd = handle_fd(hObject);
    if (fd < 0) return 0;
    return close(fd) == 0;
}
