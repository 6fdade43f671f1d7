/* Stand-in for rcdio.dll: the computer's model and board names, read from dmi/product_name and
   dmi/board_name of the devices folder, written as UTF-16. */
#include "devices.h"

static int read_name(const char *rel, unsigned short *name, int len)
{
    char path[4096], line[512] = "";
    int i = 0;
    FILE *f = fopen(dev_path(path, sizeof path, rel), "r");
    if (!f) return 0;
    if (fgets(line, sizeof line, f)) line[strcspn(line, "\r\n")] = 0;
    fclose(f);
    for (; line[i] && i < len - 1; i++) name[i] = (unsigned char)line[i];
    name[i] = 0;
    return 1;
}

int GetModelNameW(unsigned short *name1, int len1, unsigned short *name2, int len2)
{
    int model = read_name("dmi/product_name", name1, len1);
    int board = read_name("dmi/board_name", name2, len2);
    return model || board;
}
