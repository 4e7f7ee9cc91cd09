/*
 * Stand-in for Mono's MONO_IOMAP path mapping, which Mono 6.8 no longer carries out: the
 * project's code builds Windows paths ("metadata\\cms\\tree\\schema.config"). Loaded with
 * LD_PRELOAD into the mono process, this library reads every backslash in a path given to
 * the C library's file functions as a slash, then calls the real function.
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <fcntl.h>
#include <stdarg.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <sys/statfs.h>
#include <sys/statvfs.h>
#include <sys/time.h>
#include <dirent.h>
#include <unistd.h>
#include <utime.h>

/* Copies a path with backslashes into buf as slashes; other paths are used as they are. */
static const char *unix_path(const char *path, char *buf)
{
    if (path == NULL || strchr(path, '\\') == NULL || strlen(path) >= 4096)
        return path;
    char *b = buf;
    for (const char *c = path; *c; c++)
        *b++ = *c == '\\' ? '/' : *c;
    *b = 0;
    return buf;
}

#define REAL(name) static __typeof__(name) *real; if (!real) real = dlsym(RTLD_NEXT, #name)
#define MAP1(ret, name, params, call)                        \
    ret name params {                                        \
        char b1[4096]; path = unix_path(path, b1);           \
        REAL(name); return real call;                        \
    }
#define MAP2(ret, name, params, call)                        \
    ret name params {                                        \
        char b1[4096], b2[4096];                             \
        from = unix_path(from, b1); to = unix_path(to, b2);  \
        REAL(name); return real call;                        \
    }

MAP1(int, access, (const char *path, int mode), (path, mode))
MAP1(int, chdir, (const char *path), (path))
MAP1(int, chmod, (const char *path, mode_t mode), (path, mode))
MAP1(int, mkdir, (const char *path, mode_t mode), (path, mode))
MAP1(int, rmdir, (const char *path), (path))
MAP1(int, unlink, (const char *path), (path))
MAP1(int, remove, (const char *path), (path))
MAP1(int, stat, (const char *path, struct stat *st), (path, st))
MAP1(int, lstat, (const char *path, struct stat *st), (path, st))
MAP1(int, statfs, (const char *path, struct statfs *st), (path, st))
MAP1(int, statvfs, (const char *path, struct statvfs *st), (path, st))
MAP1(int, truncate, (const char *path, off_t length), (path, length))
MAP1(int, creat, (const char *path, mode_t mode), (path, mode))
MAP1(int, utime, (const char *path, const struct utimbuf *times), (path, times))
MAP1(int, utimes, (const char *path, const struct timeval times[2]), (path, times))
MAP1(DIR *, opendir, (const char *path), (path))
MAP1(FILE *, fopen, (const char *path, const char *mode), (path, mode))
MAP1(ssize_t, readlink, (const char *path, char *buf, size_t size), (path, buf, size))
MAP1(char *, realpath, (const char *path, char *resolved), (path, resolved))
MAP2(int, rename, (const char *from, const char *to), (from, to))
MAP2(int, link, (const char *from, const char *to), (from, to))
MAP2(int, symlink, (const char *from, const char *to), (from, to))

int open(const char *path, int flags, ...)
{
    char b1[4096];
    mode_t mode = 0;
    if (flags & (O_CREAT | O_TMPFILE)) {
        va_list args;
        va_start(args, flags);
        mode = va_arg(args, mode_t);
        va_end(args);
    }
    REAL(open);
    return real(unix_path(path, b1), flags, mode);
}
