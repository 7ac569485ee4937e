/*
 * Stand-in for Windows' setupapi.dll (the device list), for running GarviVex under Mono.
 * Not the real library: it holds just the five functions VariousGlobalFunctionsAndSuch declares,
 * with the arguments as that module passes them. The "Ports" class lists the lines of the text
 * file named by the environment variable SETUPAPI_PORTS_FILE, one port a line:
 *     <friendly name ending in "(COMn)"> TAB <hardware id>
 * No variable or no file: no ports.
 * Build: gcc -shared -fPIC -o libsetupapi.so setupapi.c -ldl
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define MAX_PORTS 64
#define FIELD_LEN 256
#define SPDRP_FRIENDLYNAME 0x0C
#define SPDRP_HARDWAREID 0x01

typedef struct { unsigned int cbSize; unsigned char ClassGuid[16]; int DevInst; unsigned long long Reserved; } SP_DEVINFO_DATA;

static char friendly_names[MAX_PORTS][FIELD_LEN];
static char hardware_ids[MAX_PORTS][FIELD_LEN];
static unsigned int port_count;

static void copy_field(char *destination, const char *source)
{
    strncpy(destination, source, FIELD_LEN - 1);
    destination[FIELD_LEN - 1] = 0;
    destination[strcspn(destination, "\r\n")] = 0;
}

static void load_ports(void)
{
    const char *path = getenv("SETUPAPI_PORTS_FILE");
    FILE *file = path ? fopen(path, "r") : NULL;
    char line[2 * FIELD_LEN];
    port_count = 0;
    if (!file) return;
    while (port_count < MAX_PORTS && fgets(line, sizeof line, file)) {
        char *tab = strchr(line, '\t');
        if (!tab) continue;
        *tab = 0;
        copy_field(friendly_names[port_count], line);
        copy_field(hardware_ids[port_count], tab + 1);
        port_count++;
    }
    fclose(file);
}

/* Like Windows: with no room for a GUID it reports the size needed and fails. */
int SetupDiClassGuidsFromNameA(const char *class_name, unsigned char *guids, unsigned int size, unsigned int *required)
{
    if (strcmp(class_name, "Ports") != 0) { *required = 0; return 0; }
    *required = 1;
    if (size < 1) return 0;
    memset(guids, 0, 16);
    guids[0] = 0x78;
    return 1;
}

void *SetupDiGetClassDevsA(const unsigned char *guid, unsigned int enumerator, void *parent, unsigned int flags)
{
    load_ports();
    return (void *)1;
}

int SetupDiEnumDeviceInfo(void *set, unsigned int index, SP_DEVINFO_DATA *data)
{
    if (index >= port_count) return 0;
    data->DevInst = (int)index;
    return 1;
}

int SetupDiGetDeviceRegistryPropertyA(void *set, SP_DEVINFO_DATA *data, unsigned int property, unsigned int type, char *buffer, unsigned int size, void *required)
{
    const char *value;
    if (data->DevInst < 0 || (unsigned int)data->DevInst >= port_count || size == 0) return 0;
    if (property == SPDRP_FRIENDLYNAME) value = friendly_names[data->DevInst];
    else if (property == SPDRP_HARDWAREID) value = hardware_ids[data->DevInst];
    else return 0;
    strncpy(buffer, value, size - 1);
    buffer[size - 1] = 0;
    return 1;
}

int SetupDiDestroyDeviceInfoList(void *set)
{
    return 1;
}
