/*
 * Stand-in for the two functions of Windows' msvcrt.dll that DirectoryHelper (012) calls:
 * _wmkdir and _wrmdir, over the C library's mkdir and rmdir. The paths come as UTF-16, as Mono
 * marshals CharSet.Unicode strings, and go on as UTF-8 (iconv); Windows paths' backslashes are
 * read as slashes. Mono maps "msvcrt.dll" to this library through
 * Kentico.DirectoryUtilities.dll.config (a dllmap).
 */
#include <iconv.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <unistd.h>

static char *unix_path(const unsigned short *path)
{
    size_t length = 0;
    while (path[length])
        length++;
    size_t in_left = 2 * length, out_left = 4 * length + 1;
    char *in = (char *)path, *copy = calloc(out_left, 1), *out = copy;
    iconv_t utf8 = iconv_open("UTF-8", "UTF-16LE");
    iconv(utf8, &in, &in_left, &out, &out_left);
    iconv_close(utf8);
    for (char *c = copy; *c; c++)
        if (*c == '\\')
            *c = '/';
    return copy;
}

int _wmkdir(const unsigned short *path)
{
    char *p = unix_path(path);
    int result = mkdir(p, 0777);
    free(p);
    return result;
}

int _wrmdir(const unsigned short *path)
{
    char *p = unix_path(path);
    int result = rmdir(p);
    free(p);
    return result;
}
