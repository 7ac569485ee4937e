/*
 * Stand-in for Windows' setupapi.dll (the device list), for running GarviVex under Mono.
 * Not the real library: it holds just the five functions VariousGlobalFunctionsAndSuch declares,
 * with the arguments as that module passes them. The "Ports" class lists the lines of the text
 * file named by the environment variable SETUPAPI_PORTS_FILE, one port a line:
 *     <friendly name ending in "(COMn)"> TAB <hardware id>
 * No variable or no file: no ports.
 *
 * Loaded with LD_PRELOAD as well, it makes a pseudo-terminal behave like a Windows COM port for
 * Mono's SerialPort: the modem-line ioctls (DTR, RTS) that a pty refuses succeed, and a second
 * open, in this process, of a pty it already holds open fails with EBUSY until that one is closed.
 * Build: gcc -shared -fPIC -o libsetupapi.so setupapi.c -ldl
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <fcntl.h>
#include <pthread.h>
#include <stdarg.h>
#include <sys/ioctl.h>
#include <sys/stat.h>
#include <sys/sysmacros.h>
#include <unistd.h>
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

/* ---- pseudo-terminals as COM ports (LD_PRELOAD) ---- */

#define MAX_OPEN_PTYS 64

static struct { int fd; dev_t device; } open_ptys[MAX_OPEN_PTYS];
static int open_pty_count;
static pthread_mutex_t open_ptys_lock = PTHREAD_MUTEX_INITIALIZER;

/* Unix98 pty slaves have major numbers 136 to 143. */
static int is_pty_device(dev_t device)
{
    return major(device) >= 136 && major(device) <= 143;
}

static int is_pty_fd(int fd)
{
    struct stat status;
    return fstat(fd, &status) == 0 && S_ISCHR(status.st_mode) && is_pty_device(status.st_rdev);
}

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, void *);
    va_list arguments;
    void *argument;
    va_start(arguments, request);
    argument = va_arg(arguments, void *);
    va_end(arguments);
    if (!real_ioctl) real_ioctl = (int (*)(int, unsigned long, void *))dlsym(RTLD_NEXT, "ioctl");
    if ((request == TIOCMGET || request == TIOCMSET || request == TIOCMBIS || request == TIOCMBIC) && is_pty_fd(fd)) {
        if (request == TIOCMGET) *(int *)argument = TIOCM_DTR | TIOCM_RTS;
        return 0;
    }
    return real_ioctl(fd, request, argument);
}

static int open_pty_once(int (*real_open)(const char *, int, ...), const char *path, int flags, mode_t mode)
{
    struct stat status;
    int index, fd;
    if (stat(path, &status) == 0 && S_ISCHR(status.st_mode) && is_pty_device(status.st_rdev)) {
        pthread_mutex_lock(&open_ptys_lock);
        for (index = 0; index < open_pty_count; index++) {
            if (open_ptys[index].device == status.st_rdev) {
                pthread_mutex_unlock(&open_ptys_lock);
                errno = EBUSY;
                return -1;
            }
        }
        fd = real_open(path, flags, mode);
        if (fd >= 0 && open_pty_count < MAX_OPEN_PTYS) {
            open_ptys[open_pty_count].fd = fd;
            open_ptys[open_pty_count].device = status.st_rdev;
            open_pty_count++;
        }
        pthread_mutex_unlock(&open_ptys_lock);
        return fd;
    }
    return real_open(path, flags, mode);
}

int open(const char *path, int flags, ...)
{
    static int (*real_open)(const char *, int, ...);
    va_list arguments;
    mode_t mode;
    va_start(arguments, flags);
    mode = (mode_t)va_arg(arguments, int);
    va_end(arguments);
    if (!real_open) real_open = (int (*)(const char *, int, ...))dlsym(RTLD_NEXT, "open");
    return open_pty_once(real_open, path, flags, mode);
}

int open64(const char *path, int flags, ...)
{
    static int (*real_open64)(const char *, int, ...);
    va_list arguments;
    mode_t mode;
    va_start(arguments, flags);
    mode = (mode_t)va_arg(arguments, int);
    va_end(arguments);
    if (!real_open64) real_open64 = (int (*)(const char *, int, ...))dlsym(RTLD_NEXT, "open64");
    return open_pty_once(real_open64, path, flags, mode);
}

int close(int fd)
{
    static int (*real_close)(int);
    int index;
    if (!real_close) real_close = (int (*)(int))dlsym(RTLD_NEXT, "close");
    pthread_mutex_lock(&open_ptys_lock);
    for (index = 0; index < open_pty_count; index++) {
        if (open_ptys[index].fd == fd) {
            open_ptys[index] = open_ptys[--open_pty_count];
            break;
        }
    }
    pthread_mutex_unlock(&open_ptys_lock);
    return real_close(fd);
}
