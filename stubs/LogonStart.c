/* Stand-in for LogonStart.dll: programs that start at logon are the files startup/<name> of the
   devices folder. */
#include "devices.h"

static char *entry(char *buf, size_t size, const char *name)
{
    char rel[512];
    snprintf(rel, sizeof rel, "startup/%s", name);
    return dev_path(buf, size, rel);
}

int IsLogonStartupEnabled(const char *name)
{
    char path[4096];
    return exists(entry(path, sizeof path, name));
}

int DisableLogonStartup(const char *name)
{
    char path[4096];
    return unlink(entry(path, sizeof path, name)) == 0;
}
