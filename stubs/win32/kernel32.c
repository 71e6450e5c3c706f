/* Stand-in for kernel32.dll on Linux (libkernel32.so), not the Windows library: GetModuleHandle
 * and the folder listing FindFirstFile / FindNextFile / FindClose, over a real folder. Strings
 * arrive as UTF-8 (Mono marshals CharSet.Auto so on Linux); the WIN32_FIND_DATA layout is the one
 * FileManager declares. */
#include <dirent.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>

typedef struct { uint32_t low, high; } FILETIME;
typedef struct {
    uint32_t dwFileAttributes;
    FILETIME ftCreationTime, ftLastAccessTime, ftLastWriteTime;
    uint32_t nFileSizeHigh, nFileSizeLow, dwReserved0, dwReserved1;
    char cFileName[260];
    char cAlternateFileName[14];
} WIN32_FIND_DATA;

typedef struct { DIR *dir; char path[4096]; } finder;

void *GetModuleHandle(const char *name) { (void)name; return (void *)1; }

static int fill(finder *f, WIN32_FIND_DATA *data)
{
    struct dirent *d = readdir(f->dir);
    if (!d) return 0;
    char full[4400];
    struct stat st;
    memset(data, 0, sizeof *data);
    strncpy(data->cFileName, d->d_name, sizeof data->cFileName - 1);
    snprintf(full, sizeof full, "%s/%s", f->path, d->d_name);
    if (stat(full, &st) == 0) {
        if (S_ISDIR(st.st_mode)) data->dwFileAttributes = 0x10; /* FILE_ATTRIBUTE_DIRECTORY */
        else data->dwFileAttributes = 0x80;                     /* FILE_ATTRIBUTE_NORMAL */
        data->nFileSizeHigh = (uint32_t)((uint64_t)st.st_size >> 32);
        data->nFileSizeLow = (uint32_t)st.st_size;
        uint64_t t = ((uint64_t)st.st_mtime + 11644473600ULL) * 10000000ULL;
        data->ftLastWriteTime.low = (uint32_t)t;
        data->ftLastWriteTime.high = (uint32_t)(t >> 32);
    }
    return 1;
}

void *FindFirstFile(const char *pattern, WIN32_FIND_DATA *data)
{
    finder *f = calloc(1, sizeof *f);
    strncpy(f->path, pattern, sizeof f->path - 1);
    for (char *c = f->path; *c; c++) if (*c == '\\') *c = '/';
    size_t n = strlen(f->path);
    if (n >= 1 && f->path[n - 1] == '*') f->path[--n] = 0;
    while (n > 1 && f->path[n - 1] == '/') f->path[--n] = 0;
    f->dir = opendir(n ? f->path : "/");
    if (!f->dir || !fill(f, data)) {
        if (f->dir) closedir(f->dir);
        free(f);
        return (void *)(intptr_t)-1; /* INVALID_HANDLE_VALUE */
    }
    return f;
}

int FindNextFile(void *handle, WIN32_FIND_DATA *data) { return fill(handle, data); }

int FindClose(void *handle)
{
    finder *f = handle;
    closedir(f->dir);
    free(f);
    return 1;
}
