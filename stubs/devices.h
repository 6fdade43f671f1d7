/* Shared helpers of the C stand-ins: paths into the devices folder that TELLARO_DEVICES names. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <dirent.h>
#include <sys/stat.h>
#include <unistd.h>

/* Writes TELLARO_DEVICES/<rel> into buf. */
static inline char *dev_path(char *buf, size_t size, const char *rel)
{
    const char *root = getenv("TELLARO_DEVICES");
    snprintf(buf, size, "%s/%s", root ? root : ".", rel);
    return buf;
}

/* The program's paths come with backslashes: turns them into slashes. */
static inline char *unix_path(char *buf, size_t size, const char *path)
{
    snprintf(buf, size, "%s", path);
    for (char *p = buf; *p; p++)
        if (*p == '\\') *p = '/';
    return buf;
}

static inline int exists(const char *path)
{
    struct stat st;
    return stat(path, &st) == 0;
}

static inline long long file_size(const char *path)
{
    struct stat st;
    return stat(path, &st) == 0 ? (long long)st.st_size : -1;
}

static inline int by_name(const struct dirent **a, const struct dirent **b)
{
    return strcmp((*a)->d_name, (*b)->d_name);
}

/* Folder of optical drive <letter>. */
static inline char *drive_path(char *buf, size_t size, const char *letter, const char *rel)
{
    char tmp[64];
    snprintf(tmp, sizeof tmp, "drives/%c/%s", letter[0], rel);
    return dev_path(buf, size, tmp);
}

/* Copies count bytes from offset of src into dst in 1 MiB steps, writing into progress the
   percent of (base + copied) in total; stops once *stop is set. Returns 0 when done, nonzero
   when it failed or was stopped. */
static inline int copy_file(const char *src, const char *dst, long long offset, long long count,
                     volatile long *progress, long long base, long long total, volatile int *stop)
{
    FILE *in = fopen(src, "rb"), *out = fopen(dst, "wb");
    static char block[1 << 20];
    long long done = 0;
    int rc = 0;
    if (!in || !out || fseeko(in, offset, SEEK_SET) != 0) rc = 1;
    while (!rc && done < count) {
        size_t want = count - done < (long long)sizeof block ? (size_t)(count - done) : sizeof block;
        size_t got = fread(block, 1, want, in);
        if (got == 0 || fwrite(block, 1, got, out) != got || *stop) rc = 1;
        done += got;
        if (progress) *progress = total ? (long)((base + done) * 100 / total) : 100;
    }
    if (in) fclose(in);
    if (out) fclose(out);
    return rc;
}
