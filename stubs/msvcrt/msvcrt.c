/*
 * Stand-in for the two functions of Windows' msvcrt.dll that DirectoryHelper (012) calls:
 * _mkdir and _rmdir, over the C library's mkdir and rmdir. Windows paths' backslashes are
 * read as slashes. Mono maps "msvcrt.dll" to this library through
 * Kentico.DirectoryUtilities.dll.config (a dllmap).
 */
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <unistd.h>

static char *unix_path(const char *path)
{
    char *copy = strdup(path);
    for (char *c = copy; *c; c++)
        if (*c == '\\')
            *c = '/';
    return copy;
}

int _mkdir(const char *path)
{
    char *p = unix_path(path);
    int result = mkdir(p, 0777);
    free(p);
    return result;
}

int _rmdir(const char *path)
{
    char *p = unix_path(path);
    int result = rmdir(p);
    free(p);
    return result;
}
