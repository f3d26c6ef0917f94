/* Stand-in for the device's Iphlpapi.dll: GetAdaptersInfo with the 32-bit IP_ADAPTER_INFO layout,
   for this machine's first network interface (as /sys/class/net lists them) that is not loopback. */
#include <dirent.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define ADAPTER_INFO_SIZE 640
#define ERROR_BUFFER_OVERFLOW 111
#define ERROR_NO_DATA 232

static int read_line(const char *iface, const char *item, char *out, int size)
{
    char path[512];
    snprintf(path, sizeof path, "/sys/class/net/%s/%s", iface, item);
    FILE *f = fopen(path, "r");
    if (!f) return 0;
    int ok = fgets(out, size, f) != NULL;
    fclose(f);
    return ok;
}

int GetAdaptersInfo(unsigned char *info, uint32_t *size)
{
    struct dirent **names;
    char type[16], address[64], index[16];
    unsigned int mac[6];
    int n = scandir("/sys/class/net", &names, NULL, alphasort), found = -1;
    for (int i = 0; i < n; i++) {
        const char *name = names[i]->d_name;
        if (found < 0 && name[0] != '.' && read_line(name, "type", type, sizeof type) && strtol(type, NULL, 10) != 772
            && read_line(name, "address", address, sizeof address)
            && sscanf(address, "%x:%x:%x:%x:%x:%x", &mac[0], &mac[1], &mac[2], &mac[3], &mac[4], &mac[5]) == 6)
            found = i;
    }
    int result = 0;
    if (found < 0) {
        result = ERROR_NO_DATA;
    } else if (!info || *size < ADAPTER_INFO_SIZE) {
        *size = ADAPTER_INFO_SIZE;
        result = ERROR_BUFFER_OVERFLOW;
    } else {
        const char *name = names[found]->d_name;
        memset(info, 0, ADAPTER_INFO_SIZE);
        snprintf((char *)info + 8, 260, "%s", name);
        snprintf((char *)info + 268, 132, "%s", name);
        uint32_t length = 6, ifindex = read_line(name, "ifindex", index, sizeof index) ? strtoul(index, NULL, 10) : 0, ethernet = 6;
        memcpy(info + 400, &length, 4);
        for (int b = 0; b < 6; b++) info[404 + b] = (unsigned char)mac[b];
        memcpy(info + 412, &ifindex, 4);
        memcpy(info + 416, &ethernet, 4);
    }
    for (int i = 0; i < n; i++) free(names[i]);
    if (n >= 0) free(names);
    return result;
}
