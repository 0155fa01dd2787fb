/* Stand-in for reg.dll: ReadPhysicalDrive returns this machine's first disk serial, or its
 * machine id when no disk serial can be read, as a malloc'd string (Mono frees a returned
 * string with free). Every call reads the same files, so it gives the same string. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <ctype.h>

static const char *sources[] = {
    "/sys/block/nvme0n1/device/serial",
    "/sys/block/sda/device/serial",
    "/sys/block/vda/serial",
    "/sys/block/xvda/device/serial",
    "/etc/machine-id",
    "/var/lib/dbus/machine-id",
};

/* The file's first line without surrounding blanks, or NULL when it is unreadable or blank. */
static char *read_trimmed(const char *path)
{
    char buf[256];
    FILE *f = fopen(path, "r");
    if (f == NULL)
        return NULL;
    if (fgets(buf, sizeof buf, f) == NULL) {
        fclose(f);
        return NULL;
    }
    fclose(f);
    char *start = buf;
    while (*start && isspace((unsigned char)*start))
        start++;
    size_t len = strlen(start);
    while (len > 0 && isspace((unsigned char)start[len - 1]))
        start[--len] = '\0';
    if (len == 0)
        return NULL;
    char *out = malloc(len + 1);
    if (out != NULL)
        memcpy(out, start, len + 1);
    return out;
}

char *ReadPhysicalDrive(void)
{
    for (size_t i = 0; i < sizeof sources / sizeof sources[0]; i++) {
        char *code = read_trimmed(sources[i]);
        if (code != NULL)
            return code;
    }
    return calloc(1, 1);
}
