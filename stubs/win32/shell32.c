/* Stand-in for shell32.dll on Linux (libshell32.so), not the Windows library: SHFileOperation
 * really moves, copies (folders with their contents) and deletes the double-NUL-terminated UTF-16
 * path lists of SHFILEOPSTRUCT. A destination that is an existing folder receives the sources by
 * name; otherwise it is the new path. Answers 0 on success. */
#include <dirent.h>
#include <fcntl.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <unistd.h>

typedef struct {
    void *hwnd;
    uint32_t wFunc;
    const uint16_t *pFrom, *pTo;
    uint16_t fFlags;
    int32_t fAnyOperationsAborted;
    void *hNameMappings;
    const char *lpszProgressTitle;
} SHFILEOPSTRUCT;

enum { FO_MOVE = 1, FO_COPY = 2, FO_DELETE = 3 };

/* One UTF-16 path to UTF-8, backslashes turned to slashes; returns the next path or NULL. */
static const uint16_t *next_path(const uint16_t *s, char *out, size_t size)
{
    size_t n = 0;
    if (!s || !*s) return NULL;
    for (; *s && n + 4 < size; s++) {
        uint32_t c = *s;
        if (c >= 0xD800 && c < 0xDC00 && s[1] >= 0xDC00 && s[1] < 0xE000)
            c = 0x10000 + ((c - 0xD800) << 10) + (*++s - 0xDC00);
        if (c == '\\') c = '/';
        if (c < 0x80) out[n++] = (char)c;
        else if (c < 0x800) { out[n++] = (char)(0xC0 | c >> 6); out[n++] = (char)(0x80 | (c & 0x3F)); }
        else if (c < 0x10000) { out[n++] = (char)(0xE0 | c >> 12); out[n++] = (char)(0x80 | (c >> 6 & 0x3F)); out[n++] = (char)(0x80 | (c & 0x3F)); }
        else { out[n++] = (char)(0xF0 | c >> 18); out[n++] = (char)(0x80 | (c >> 12 & 0x3F)); out[n++] = (char)(0x80 | (c >> 6 & 0x3F)); out[n++] = (char)(0x80 | (c & 0x3F)); }
    }
    out[n] = 0;
    return s + 1;
}

static int remove_all(const char *path)
{
    struct stat st;
    if (lstat(path, &st) != 0) return -1;
    if (S_ISDIR(st.st_mode)) {
        DIR *d = opendir(path);
        struct dirent *e;
        char child[4400];
        if (!d) return -1;
        while ((e = readdir(d)))
            if (strcmp(e->d_name, ".") && strcmp(e->d_name, "..")) {
                snprintf(child, sizeof child, "%s/%s", path, e->d_name);
                if (remove_all(child)) { closedir(d); return -1; }
            }
        closedir(d);
        return rmdir(path);
    }
    return unlink(path);
}

static int copy_all(const char *from, const char *to)
{
    struct stat st;
    if (stat(from, &st) != 0) return -1;
    if (S_ISDIR(st.st_mode)) {
        DIR *d = opendir(from);
        struct dirent *e;
        char a[4400], b[4400];
        if (!d || (mkdir(to, st.st_mode & 0777) && access(to, F_OK))) { if (d) closedir(d); return -1; }
        while ((e = readdir(d)))
            if (strcmp(e->d_name, ".") && strcmp(e->d_name, "..")) {
                snprintf(a, sizeof a, "%s/%s", from, e->d_name);
                snprintf(b, sizeof b, "%s/%s", to, e->d_name);
                if (copy_all(a, b)) { closedir(d); return -1; }
            }
        closedir(d);
        return 0;
    }
    int in = open(from, O_RDONLY), out = in < 0 ? -1 : open(to, O_WRONLY | O_CREAT | O_TRUNC, st.st_mode & 0777);
    char buf[65536];
    ssize_t r = 0;
    while (out >= 0 && (r = read(in, buf, sizeof buf)) > 0)
        if (write(out, buf, (size_t)r) != r) { r = -1; break; }
    if (in >= 0) close(in);
    if (out >= 0) close(out);
    return in < 0 || out < 0 || r < 0 ? -1 : 0;
}

int SHFileOperation(SHFILEOPSTRUCT *op)
{
    char from[4096], to[4096], target[8300];
    const uint16_t *src = op->pFrom, *dst = op->pTo;
    struct stat st;
    int failed = 0, any = 0;
    to[0] = 0;
    if (op->wFunc != FO_DELETE && !next_path(dst, to, sizeof to)) return 0x7C; /* no destination */
    while ((src = next_path(src, from, sizeof from))) {
        any = 1;
        if (op->wFunc == FO_DELETE) { failed |= remove_all(from) != 0; continue; }
        const char *name = strrchr(from, '/');
        if (stat(to, &st) == 0 && S_ISDIR(st.st_mode))
            snprintf(target, sizeof target, "%s/%s", to, name ? name + 1 : from);
        else
            snprintf(target, sizeof target, "%s", to);
        if (op->wFunc == FO_COPY) failed |= copy_all(from, target) != 0;
        else if (op->wFunc == FO_MOVE)
            failed |= rename(from, target) != 0 && (copy_all(from, target) || remove_all(from));
        else return 0x7C;
    }
    op->fAnyOperationsAborted = 0;
    return !any ? 0x7C : failed ? 0x75 : 0;
}
