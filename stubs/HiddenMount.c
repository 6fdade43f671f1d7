/* Stand-in for HiddenMount.dll: mounting hidden partition P of disk D, the folder
   disk<D>.part<P> of the devices folder, links its top-level entries into a given folder. */
#include "devices.h"

int HiddenMount(int disk, int partition, const char *folder)
{
    char rel[64], part[4096], real[4096], mount[4096], target[8192], link[8192];
    struct dirent *e;
    DIR *dir;
    snprintf(rel, sizeof rel, "disk%d.part%d", disk, partition);
    if (!realpath(dev_path(part, sizeof part, rel), real) || !(dir = opendir(real))) return 0;
    unix_path(mount, sizeof mount, folder);
    while ((e = readdir(dir))) {
        if (!strcmp(e->d_name, ".") || !strcmp(e->d_name, "..")) continue;
        snprintf(target, sizeof target, "%s/%s", real, e->d_name);
        snprintf(link, sizeof link, "%s/%s", mount, e->d_name);
        symlink(target, link);
    }
    closedir(dir);
    return 1;
}

int HiddenUnMount(const char *folder)
{
    char mount[4096], link[8192];
    struct dirent *e;
    struct stat st;
    DIR *dir = opendir(unix_path(mount, sizeof mount, folder));
    if (!dir) return 0;
    while ((e = readdir(dir))) {
        snprintf(link, sizeof link, "%s/%s", mount, e->d_name);
        if (lstat(link, &st) == 0 && S_ISLNK(st.st_mode)) unlink(link);
    }
    closedir(dir);
    return 1;
}
