/*
 * atssupport: the program's own native support library (atssupport.dll on Windows), written for
 * Linux as libatssupport.so. It holds the entry points the program calls: the size and free space
 * of the volume that holds a path, and the service's local-time hook.
 */
#include <errno.h>
#include <limits.h>
#include <stdint.h>
#include <stdio.h>
#include <string.h>
#include <sys/statvfs.h>

/* The volume that holds path: a path not made yet is answered by its nearest existing parent. */
static int volumestat(const char *path, struct statvfs *st)
{
    char folder[PATH_MAX];
    char *cut;

    if (path == NULL || strlen(path) >= sizeof(folder)) return -1;
    strcpy(folder, path);
    while (statvfs(folder[0] ? folder : ".", st) != 0) {
        if ((errno != ENOENT && errno != ENOTDIR) || folder[0] == 0) return -1;
        cut = strrchr(folder, '/');
        if (cut == NULL) folder[0] = 0;
        else if (cut == folder) {
            if (folder[1] == 0) return -1;
            folder[1] = 0;
        }
        else *cut = 0;
    }
    return 0;
}

/* Total bytes of the volume that holds disk, or -1. */
int64_t galvefenGetTotalDiskSpace(const char *disk)
{
    struct statvfs st;

    if (volumestat(disk, &st) != 0) return -1;
    return (int64_t)st.f_blocks * (int64_t)st.f_frsize;
}

/* Bytes of that volume free to this process, or -1. */
int64_t galvefenGetFreeDiskSpace(const char *disk)
{
    struct statvfs st;

    if (volumestat(disk, &st) != 0) return -1;
    return (int64_t)st.f_bavail * (int64_t)st.f_frsize;
}

/*
 * The service sets the local time it receives from the administration server. The machine's clock
 * is never changed here: the time asked for is logged instead, a stand-in of the system clock.
 * Returns nonzero, as Windows' SetLocalTime does on success.
 */
int atsSetLocalTime(int year, int month, int day, int hour, int minute, int second, int millisecond)
{
    fprintf(stderr, "atsSetLocalTime: %04d-%02d-%02d %02d:%02d:%02d.%03d (clock left unchanged)\n",
            year, month, day, hour, minute, second, millisecond);
    fflush(stderr);
    return 1;
}
