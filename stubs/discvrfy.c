/* Stand-in for discvrfy.dll: compares an ISO with the disc in drive \\.\L: byte by byte. */
#include "devices.h"

static volatile int stopped;

int CheckBurnResult(volatile long *progress, const char *iso, const char *drive)
{
    char disc[4096], path[4096];
    static char a[1 << 20], b[1 << 20];
    const char *colon = strrchr(drive, ':');
    long long size, done = 0;
    int same;
    FILE *fa, *fb;
    stopped = 0;
    if (!colon || colon == drive) return 0;
    drive_path(disc, sizeof disc, colon - 1, "disc");
    size = file_size(unix_path(path, sizeof path, iso));
    same = size >= 0 && size == file_size(disc);
    fa = fopen(path, "rb");
    fb = fopen(disc, "rb");
    same = same && fa && fb;
    while (same && done < size) {
        size_t got = fread(a, 1, sizeof a, fa);
        same = got > 0 && fread(b, 1, got, fb) == got && memcmp(a, b, got) == 0 && !stopped;
        done += got;
        *progress = (long)(done * 100 / size);
    }
    if (fa) fclose(fa);
    if (fb) fclose(fb);
    return same;
}

void Uninit(void)
{
    stopped = 1;
}
