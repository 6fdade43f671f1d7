/* Stand-in for PowerBurner.dll (the Power2Go burner): installed when the devices folder holds
   Power2Go; burns an ISO onto the blank disc of a writer, the id counting all drives in letter
   order. */
#include "devices.h"

static volatile int aborted;

int IsPower2GoInstalled(void)
{
    char path[4096];
    return exists(dev_path(path, sizeof path, "Power2Go"));
}

static int is_drive(const struct dirent *e)
{
    return e->d_name[0] != '.';
}

int BurnbyPower2Go(const char *iso, int id, const char *className)
{
    char drives[4096], disc[4096], source[4096];
    struct dirent **list;
    long long size;
    int count = scandir(dev_path(drives, sizeof drives, "drives"), &list, is_drive, by_name);
    if (id < 0 || id >= count) return 0;
    drive_path(disc, sizeof disc, list[id]->d_name, "disc");
    size = file_size(unix_path(source, sizeof source, iso));
    if (file_size(disc) != 0 || size < 0) return 0;
    aborted = 0;
    return copy_file(source, disc, 0, size, NULL, 0, size, &aborted) == 0;
}

void AbortBurning(void)
{
    aborted = 1;
}
