/*
 * Stand-in for the Windows DLL entry points the program calls (kernel32.dll: SetErrorMode,
 * GetVolumeInformationA; Shlwapi.dll: PathIsDirectoryEmptyA), built for Linux as libwinapi.so and
 * mapped with Mono's dllmap. Each answers from the Linux file system.
 */
#include <dirent.h>
#include <limits.h>
#include <mntent.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/statvfs.h>

/* Shlwapi PathIsDirectoryEmptyA: nonzero when path is a directory that holds no entry. */
int PathIsDirectoryEmptyA(const char *path)
{
    DIR *dir;
    struct dirent *entry;
    int empty = 1;

    if (path == NULL || (dir = opendir(path)) == NULL) return 0;
    while ((entry = readdir(dir)) != NULL) {
        if (strcmp(entry->d_name, ".") != 0 && strcmp(entry->d_name, "..") != 0) {
            empty = 0;
            break;
        }
    }
    closedir(dir);
    return empty;
}

/* kernel32 SetErrorMode: Linux shows no error boxes; the mode is kept and the previous one returned. */
static unsigned int errormode;

unsigned int SetErrorMode(unsigned int mode)
{
    unsigned int previous = errormode;

    errormode = mode;
    return previous;
}

static void copytext(char *target, unsigned int size, const char *text)
{
    if (target == NULL || size == 0) return;
    strncpy(target, text, size - 1);
    target[size - 1] = 0;
}

/*
 * kernel32 GetVolumeInformationA: the mount that holds root. The volume name is its mount point,
 * the file system name its type; serial and name length come from statvfs. Flags: case-sensitive
 * search (1), case-preserved names (2), read-only volume (0x80000). Returns 0 when root is unknown.
 */
int GetVolumeInformationA(const char *root, char *volumename, unsigned int volumenamesize,
                          unsigned int *serialnumber, unsigned int *maxlength, unsigned int *flags,
                          char *filesystemname, unsigned int filesystemnamesize)
{
    struct statvfs st;
    char full[PATH_MAX];
    char mountdir[PATH_MAX] = "/";
    char mounttype[256] = "";
    size_t best = 0, length;
    FILE *table;
    struct mntent *mount;

    if (root == NULL || statvfs(root, &st) != 0 || realpath(root, full) == NULL) return 0;
    table = setmntent("/proc/self/mounts", "r");
    while (table != NULL && (mount = getmntent(table)) != NULL) {
        length = strlen(mount->mnt_dir);
        if (strncmp(full, mount->mnt_dir, length) != 0) continue;
        if (length > 1 && full[length] != 0 && full[length] != '/') continue;
        if (length < best || length >= sizeof(mountdir) || strlen(mount->mnt_type) >= sizeof(mounttype)) continue;
        best = length;
        strcpy(mountdir, mount->mnt_dir);
        strcpy(mounttype, mount->mnt_type);
    }
    if (table != NULL) endmntent(table);

    copytext(volumename, volumenamesize, mountdir);
    copytext(filesystemname, filesystemnamesize, mounttype);
    if (serialnumber != NULL) *serialnumber = (unsigned int)st.f_fsid;
    if (maxlength != NULL) *maxlength = (unsigned int)st.f_namemax;
    if (flags != NULL) *flags = 1 | 2 | ((st.f_flag & ST_RDONLY) ? 0x80000 : 0);
    return 1;
}
