/* Stand-in for \RecoverDVD\abrtexpt.dll: the disks disk<N>.img of the devices folder, their
   backup into pieces, and the trays of the optical drives. */
#include "devices.h"

static volatile int terminated;

static char *disk_path(char *buf, size_t size, int disk)
{
    char rel[32];
    snprintf(rel, sizeof rel, "disk%d.img", disk);
    return dev_path(buf, size, rel);
}

int GetDiskCount(void)
{
    char path[4096];
    int count = 0;
    while (exists(disk_path(path, sizeof path, count))) count++;
    return count;
}

int GetTotalSectors(int disk)
{
    char path[4096];
    long long size = file_size(disk_path(path, sizeof path, disk));
    return size < 0 ? 0 : (int)(size / 512);
}

/* Copies the disk into pieces of splitMiB: the first at img, then img's name with .001, .002, ... */
int FullBackup(int disk, const char *img, volatile long *progress, int splitMiB, int compress)
{
    char source[4096], piece[4096], *ext;
    long long total, split = (long long)splitMiB << 20, offset = 0;
    int n = 0;
    terminated = 0;
    total = file_size(disk_path(source, sizeof source, disk));
    if (total < 0 || split <= 0) return 1;
    unix_path(piece, sizeof piece - 8, img);
    ext = strrchr(piece, '.');
    if (!ext || strchr(ext, '/')) ext = piece + strlen(piece);
    do {
        long long count = total - offset < split ? total - offset : split;
        if (n) sprintf(ext, ".%03d", n);
        if (copy_file(source, piece, offset, count, progress, offset, total, &terminated)) return 1;
        offset += count;
        n++;
    } while (offset < total);
    return 0;
}

void Terminate(void)
{
    terminated = 1;
}

void LockUnlockTray(const char *letter, int lock)
{
    char path[4096];
    drive_path(path, sizeof path, letter, "locked");
    if (lock) {
        FILE *f = fopen(path, "w");
        if (f) fclose(f);
    } else
        unlink(path);
}

/* Unlocks the tray and ejects the disc into out/<n>, numbered 1, 2, ... */
void OpenTrayFromLockState(const char *letter)
{
    char disc[4096], out[4096], rel[32];
    int n = 1;
    LockUnlockTray(letter, 0);
    if (!exists(drive_path(disc, sizeof disc, letter, "disc"))) return;
    mkdir(drive_path(out, sizeof out, letter, "out"), 0755);
    do {
        snprintf(rel, sizeof rel, "out/%d", n++);
        drive_path(out, sizeof out, letter, rel);
    } while (exists(out));
    rename(disc, out);
}
