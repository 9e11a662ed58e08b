/* kernel32.c - a small POSIX stand-in for the few kernel32 file calls that modFileAPI declares
 * (CreateFileW, ReadFile, WriteFile, SetFilePointerEx, GetFileSizeEx, SetEndOfFile, CloseHandle),
 * for running IxleNix under Mono where no Windows DLL exists. The build compiles it into
 * libkernel32.so next to the assembly, where Mono finds it for `Lib "kernel32"`. Nothing else
 * of kernel32 is here.
 *
 * - The name arrives as UTF-8 although the Declare is Unicode: a VB Declare passes a ByVal String
 *   as VBByRefStr, which Mono always marshals as UTF-8 (seen). A "\\?\" prefix is dropped and
 *   every "\" becomes "/".
 * - A handle is the descriptor plus HANDLE_BASE, never a small number: modFileAPI serves any
 *   handle below FileAPI_MemCount from memory. Failure gives INVALID_HANDLE_VALUE (-1).
 * - Only what the code passes is understood: access GENERIC_READ, or GENERIC_READ|GENERIC_WRITE;
 *   dispositions CREATE_ALWAYS (2) and OPEN_EXISTING (3). The share mode is ignored. As on
 *   Windows, a folder does not open.
 */
#include <fcntl.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <unistd.h>

#define HANDLE_BASE 0x40000000
#define INVALID_HANDLE_VALUE ((intptr_t)-1)
#define GENERIC_WRITE 0x40000000u
#define CREATE_ALWAYS 2u
#define OPEN_EXISTING 3u

static int handle_fd(intptr_t h) { return h >= HANDLE_BASE ? (int)(h - HANDLE_BASE) : -1; }

/* The name as a POSIX path ("\\?\" dropped, "\" -> "/"); caller frees. */
static char *posix_path(const char *name)
{
    char *p;
    if (strncmp(name, "\\\\?\\", 4) == 0) name += 4;
    if (!(p = strdup(name))) return NULL;
    for (char *c = p; *c; c++)
        if (*c == '\\') *c = '/';
    return p;
}

intptr_t CreateFileW(const char *name, uint32_t access, uint32_t share, void *security,
                     uint32_t disposition, uint32_t flags, intptr_t templateFile)
{
    int oflags = (access & GENERIC_WRITE) ? O_RDWR : O_RDONLY;
    struct stat st;
    char *path;
    int fd;
    (void)share; (void)security; (void)flags; (void)templateFile;
    if (disposition == CREATE_ALWAYS) oflags |= O_CREAT | O_TRUNC;
    else if (disposition != OPEN_EXISTING) return INVALID_HANDLE_VALUE;
    if (!name || !(path = posix_path(name))) return INVALID_HANDLE_VALUE;
    fd = open(path, oflags, 0666);
    free(path);
    if (fd < 0) return INVALID_HANDLE_VALUE;
    if (fstat(fd, &st) != 0 || S_ISDIR(st.st_mode)) { close(fd); return INVALID_HANDLE_VALUE; }
    return (intptr_t)fd + HANDLE_BASE;
}

int ReadFile(intptr_t h, void *buf, uint32_t count, uint32_t *done, void *overlapped)
{
    int fd = handle_fd(h);
    uint32_t got = 0;
    (void)overlapped;
    if (done) *done = 0;
    if (fd < 0) return 0;
    while (got < count) {               /* a short count means end of file, as on Windows */
        ssize_t r = read(fd, (char *)buf + got, count - got);
        if (r < 0) return 0;
        if (r == 0) break;
        got += (uint32_t)r;
    }
    if (done) *done = got;
    return 1;
}

int WriteFile(intptr_t h, const void *buf, uint32_t count, uint32_t *done, void *overlapped)
{
    int fd = handle_fd(h);
    uint32_t put = 0;
    (void)overlapped;
    if (done) *done = 0;
    if (fd < 0) return 0;
    while (put < count) {
        ssize_t r = write(fd, (const char *)buf + put, count - put);
        if (r <= 0) return 0;
        put += (uint32_t)r;
    }
    if (done) *done = put;
    return 1;
}

int SetFilePointerEx(intptr_t h, int64_t distance, int64_t *newPos, uint32_t method)
{
    int fd = handle_fd(h);
    off_t r;
    if (fd < 0 || method > 2) return 0;   /* FILE_BEGIN 0, FILE_CURRENT 1, FILE_END 2 */
    r = lseek(fd, (off_t)distance, method == 0 ? SEEK_SET : method == 1 ? SEEK_CUR : SEEK_END);
    if (r < 0) return 0;
    if (newPos) *newPos = (int64_t)r;
    return 1;
}

int GetFileSizeEx(intptr_t h, int64_t *size)
{
    int fd = handle_fd(h);
    struct stat st;
    if (fd < 0 || fstat(fd, &st) != 0) return 0;
    *size = (int64_t)st.st_size;
    return 1;
}

int SetEndOfFile(intptr_t h)
{
    int fd = handle_fd(h);
    off_t pos;
    if (fd < 0 || (pos = lseek(fd, 0, SEEK_CUR)) < 0) return 0;
    return ftruncate(fd, pos) == 0;
}

int CloseHandle(intptr_t h)
{
    int fd = handle_fd(h);
    return fd >= 0 && close(fd) == 0;
}
