/*
 * Stand-in for FTDI's D2XX driver (FTD2XX.DLL) and the DQCOM USB dongle, built as
 * libFTD2XX.DLL.so beside the assemblies, where Mono looks for "FTD2XX.DLL".
 * Only the FT_ functions QuiqFtdiPort calls are here.
 *
 * Settings (environment):
 *   FTD2XX_STANDIN=127.0.0.1:5020   the charger stand-in's TCP address: the dongle's serial line.
 *                                   Without it no device is reported.
 *   FTD2XX_STANDIN_NAME=QD00004242  optional name in the EEPROM user area (first 10 bytes are
 *                                   read); without it the user area is blank.
 * The one device has id 0x0403BA08, serial "FTSTAND1" and a NUL-terminated description.
 * FT_Read waits for the asked count or the read timeout of FT_SetTimeouts; FT_Purge drops input.
 */
#include <arpa/inet.h>
#include <errno.h>
#include <netinet/in.h>
#include <netinet/tcp.h>
#include <poll.h>
#include <stdlib.h>
#include <string.h>
#include <sys/socket.h>
#include <time.h>
#include <unistd.h>

enum { FT_OK = 0, FT_INVALID_HANDLE = 1, FT_DEVICE_NOT_FOUND = 2, FT_IO_ERROR = 4 };
#define DEVICE_ID 0x0403BA08
#define DEVICE_SERIAL "FTSTAND1"
#define DEVICE_DESC "TorvaNo USB Interface stand-in"
#define UA_SIZE 64
#define MAX_HANDLES 64

typedef struct { int used; int fd; int read_timeout_ms; } device;
static device handles[MAX_HANDLES + 1];   /* handle 0 means closed */

static const char *address(void) { return getenv("FTD2XX_STANDIN"); }

static device *dev(int h) {
    return (h > 0 && h <= MAX_HANDLES && handles[h].used) ? &handles[h] : NULL;
}

/* Connects the handle's line to the charger stand-in on first use. */
static int line(device *d) {
    if (d->fd >= 0) return d->fd;
    const char *a = address();
    if (!a) return -1;
    char host[64];
    strncpy(host, a, sizeof host - 1);
    host[sizeof host - 1] = 0;
    char *colon = strchr(host, ':');
    if (!colon) return -1;
    *colon = 0;
    struct sockaddr_in sa = { .sin_family = AF_INET, .sin_port = htons(atoi(colon + 1)) };
    if (inet_pton(AF_INET, host, &sa.sin_addr) != 1) return -1;
    int fd = socket(AF_INET, SOCK_STREAM, 0);
    if (fd < 0) return -1;
    if (connect(fd, (struct sockaddr *)&sa, sizeof sa) != 0) { close(fd); return -1; }
    int one = 1;
    setsockopt(fd, IPPROTO_TCP, TCP_NODELAY, &one, sizeof one);
    d->fd = fd;
    return fd;
}

int FT_CreateDeviceInfoList(int *count) { *count = address() ? 1 : 0; return FT_OK; }

int FT_GetDeviceInfoDetail(int index, int *flags, int *type, int *id, int *loc, char *serial,
                           char *desc, int *handle) {
    if (!address() || index != 0) return FT_DEVICE_NOT_FOUND;
    *flags = 0; *type = 5; *id = DEVICE_ID; *loc = 0x11; *handle = 0;
    strcpy(serial, DEVICE_SERIAL);
    strcpy(desc, DEVICE_DESC);
    return FT_OK;
}

int FT_OpenEx(char *serial, int flags, int *handle) {
    if (!address() || strncmp(serial, DEVICE_SERIAL, strlen(DEVICE_SERIAL)) != 0)
        return FT_DEVICE_NOT_FOUND;
    for (int h = 1; h <= MAX_HANDLES; h++)
        if (!handles[h].used) {
            handles[h] = (device){ 1, -1, 0 };
            *handle = h;
            return FT_OK;
        }
    return FT_DEVICE_NOT_FOUND;
}

int FT_Close(int h) {
    device *d = dev(h);
    if (!d) return FT_INVALID_HANDLE;
    if (d->fd >= 0) close(d->fd);
    d->used = 0;
    return FT_OK;
}

int FT_EE_UASize(int h, int *size) {
    if (!dev(h)) return FT_INVALID_HANDLE;
    *size = UA_SIZE;
    return FT_OK;
}

int FT_EE_UARead(int h, unsigned char *data, int len, int *read) {
    if (!dev(h)) return FT_INVALID_HANDLE;
    if (len > UA_SIZE) len = UA_SIZE;
    memset(data, 0, len);
    const char *name = getenv("FTD2XX_STANDIN_NAME");
    if (name) memcpy(data, name, strlen(name) < (size_t)len ? strlen(name) : (size_t)len);
    *read = len;
    return FT_OK;
}

int FT_ResetDevice(int h) { return dev(h) ? FT_OK : FT_INVALID_HANDLE; }
int FT_SetBaudRate(int h, int baud) { return dev(h) ? FT_OK : FT_INVALID_HANDLE; }
int FT_SetDataCharacteristics(int h, unsigned char bits, unsigned char stop, unsigned char parity) {
    return dev(h) ? FT_OK : FT_INVALID_HANDLE;
}
int FT_SetFlowControl(int h, int flow, unsigned char xon, unsigned char xoff) {
    return dev(h) ? FT_OK : FT_INVALID_HANDLE;
}

int FT_SetTimeouts(int h, int read_ms, int write_ms) {
    device *d = dev(h);
    if (!d) return FT_INVALID_HANDLE;
    d->read_timeout_ms = read_ms;
    return FT_OK;
}

/* Drops whatever input is waiting (FT_PURGE_RX = 1). */
int FT_Purge(int h, int mask) {
    device *d = dev(h);
    if (!d) return FT_INVALID_HANDLE;
    if ((mask & 1) && d->fd >= 0) {
        unsigned char junk[256];
        while (recv(d->fd, junk, sizeof junk, MSG_DONTWAIT) > 0) {}
    }
    return FT_OK;
}

int FT_Write(int h, const unsigned char *buf, int len, int *written) {
    device *d = dev(h);
    if (!d) return FT_INVALID_HANDLE;
    *written = 0;
    int fd = line(d);
    if (fd < 0) return FT_IO_ERROR;
    while (*written < len) {
        ssize_t n = send(fd, buf + *written, len - *written, MSG_NOSIGNAL);
        if (n < 0 && errno == EINTR) continue;
        if (n <= 0) return FT_IO_ERROR;
        *written += n;
    }
    return FT_OK;
}

static long now_ms(void) {
    struct timespec ts;
    clock_gettime(CLOCK_MONOTONIC, &ts);
    return ts.tv_sec * 1000L + ts.tv_nsec / 1000000L;
}

int FT_Read(int h, unsigned char *buf, int len, int *got) {
    device *d = dev(h);
    if (!d) return FT_INVALID_HANDLE;
    *got = 0;
    int fd = line(d);
    if (fd < 0) return FT_IO_ERROR;
    long deadline = now_ms() + d->read_timeout_ms;
    while (*got < len) {
        long left = deadline - now_ms();
        struct pollfd p = { fd, POLLIN, 0 };
        if (left <= 0) break;
        int ready = poll(&p, 1, (int)left);
        if (ready < 0 && errno == EINTR) continue;   /* Mono's runtime signals */
        if (ready <= 0) break;
        ssize_t n = recv(fd, buf + *got, len - *got, 0);
        if (n < 0 && errno == EINTR) continue;
        if (n <= 0) break;
        *got += n;
    }
    return FT_OK;
}
