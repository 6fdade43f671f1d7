/* Stand-in for RecoveryDVDLang.dll: the program's texts, read from RecoveryDVDLang.ini in the
   library's own folder, section [langId] or else [1033]. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <libgen.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

static char section[16] = "1033";

static char *ini_path(char *buf, size_t size)
{
    Dl_info info;
    char self[4096];
    dladdr((void *)ini_path, &info);
    snprintf(self, sizeof self, "%s", info.dli_fname);
    snprintf(buf, size, "%s/RecoveryDVDLang.ini", dirname(self));
    return buf;
}

/* Looks key up in [sect]; returns a malloc'd copy of its text, or NULL. Sets *seen when the
   section is there. */
static char *lookup(const char *sect, const char *key, int *seen)
{
    char path[4096], line[4096], *found = NULL;
    int inside = 0;
    size_t keylen = strlen(key), sectlen = strlen(sect);
    FILE *f = fopen(ini_path(path, sizeof path), "r");
    *seen = 0;
    if (!f) return NULL;
    while (!found && fgets(line, sizeof line, f)) {
        line[strcspn(line, "\r\n")] = 0;
        if (line[0] == '[') {
            inside = strncmp(line + 1, sect, sectlen) == 0 && line[1 + sectlen] == ']';
            *seen |= inside;
        } else if (inside && keylen && strncmp(line, key, keylen) == 0 && line[keylen] == '=')
            found = strdup(line + keylen + 1);
    }
    fclose(f);
    return found;
}

int Init(int langId)
{
    int seen;
    snprintf(section, sizeof section, "%d", langId);
    lookup(section, "", &seen);
    if (!seen) strcpy(section, "1033");
    return 1;
}

char *GetString(const char *key)
{
    int seen;
    char *text = lookup(section, key, &seen);
    return text ? text : strdup("");
}
