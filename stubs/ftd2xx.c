/* Stand-in for FTDI's D2XX driver (FTD2XX.DLL) and the USB converters it reaches.
 * The devices are listed in FTD2XX_DEVICES as "DESCRIPTION,SERIAL,PORT;..."; an opened device
 * carries its bytes over a TCP connection to 127.0.0.1:PORT (stubs/devices.py plays the far side).
 * Build: gcc -shared -fPIC -O2 -o OUTDIR/libFTD2XX.DLL.so stubs/ftd2xx.c
 * Mono loads Lib "FTD2XX.DLL" as libFTD2XX.DLL.so through LD_LIBRARY_PATH. */
#include <arpa/inet.h>
#include <errno.h>
#include <netinet/in.h>
#include <netinet/tcp.h>
#include <poll.h>
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/ioctl.h>
#include <sys/socket.h>
#include <time.h>
#include <unistd.h>

typedef unsigned int DWORD;
typedef void *FT_HANDLE;
enum { FT_OK, FT_INVALID_HANDLE, FT_DEVICE_NOT_FOUND, FT_DEVICE_NOT_OPENED, FT_IO_ERROR };
#define LIST_NUMBER_ONLY 0x80000000u
#define LIST_BY_INDEX 0x40000000u
#define MAXDEV 16

struct slot { int used, fd, index; DWORD baud; unsigned char bits, stop, parity; };
static struct slot slots[MAXDEV];
static DWORD read_timeout[MAXDEV]; /* per device index, kept across close and open */
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;

/* Finds entry `index` of FTD2XX_DEVICES; returns the entry count when index < 0. */
static int device(int index, char *desc, char *serial, int *port)
{
    const char *env = getenv("FTD2XX_DEVICES");
    char d[64], s[64];
    int n = 0, p, len;
    while (env && *env) {
        if (sscanf(env, " %63[^,;],%63[^,;],%d%n", d, s, &p, &len) == 3) {
            if (n == index) {
                if (desc) strcpy(desc, d);
                if (serial) strcpy(serial, s);
                if (port) *port = p;
                return 1;
            }
            n++;
        }
        env = strchr(env, ';');
        if (env) env++;
    }
    return index < 0 ? n : 0;
}

/* The handle's low 32 bits carry slot + 1, whatever width the caller passed it in. */
static int fd_of(FT_HANDLE h, struct slot **sp)
{
    unsigned int i = (unsigned int)(uintptr_t)h - 1;
    int fd = -1;
    pthread_mutex_lock(&lock);
    if (i < MAXDEV && slots[i].used) {
        fd = slots[i].fd;
        if (sp) *sp = &slots[i];
    }
    pthread_mutex_unlock(&lock);
    return fd;
}

static long now_ms(void)
{
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return t.tv_sec * 1000L + t.tv_nsec / 1000000;
}

int FT_ListDevices(void *arg1, void *arg2, DWORD flags)
{
    if (flags == LIST_NUMBER_ONLY) {
        *(DWORD *)arg1 = device(-1, NULL, NULL, NULL);
        return FT_OK;
    }
    int index = (int)(uintptr_t)arg1;
    char d[64], s[64];
    if (!(flags & LIST_BY_INDEX) || !device(index, d, s, NULL)) return FT_DEVICE_NOT_FOUND;
    if ((flags & 3) == 1) strcpy(arg2, s);
    else if ((flags & 3) == 2) strcpy(arg2, d);
    else return FT_DEVICE_NOT_FOUND;
    return FT_OK;
}

int FT_Open(int deviceNumber, FT_HANDLE *pHandle)
{
    int port, fd, one = 1, i;
    if (deviceNumber < 0 || deviceNumber >= MAXDEV || !device(deviceNumber, NULL, NULL, &port))
        return FT_DEVICE_NOT_FOUND;
    pthread_mutex_lock(&lock); /* as with the real driver, an open device can't be opened again */
    for (i = 0; i < MAXDEV && !(slots[i].used && slots[i].index == deviceNumber); i++) ;
    pthread_mutex_unlock(&lock);
    if (i < MAXDEV) return FT_DEVICE_NOT_OPENED;
    struct sockaddr_in a = { .sin_family = AF_INET, .sin_port = htons(port) };
    a.sin_addr.s_addr = htonl(INADDR_LOOPBACK);
    fd = socket(AF_INET, SOCK_STREAM, 0);
    if (fd < 0 || connect(fd, (struct sockaddr *)&a, sizeof a) < 0) {
        if (fd >= 0) close(fd);
        return FT_DEVICE_NOT_OPENED;
    }
    setsockopt(fd, IPPROTO_TCP, TCP_NODELAY, &one, sizeof one);
    pthread_mutex_lock(&lock);
    for (i = 0; i < MAXDEV && slots[i].used; i++) ;
    if (i < MAXDEV) slots[i] = (struct slot){ 1, fd, deviceNumber, 9600, 8, 0, 0 };
    pthread_mutex_unlock(&lock);
    if (i == MAXDEV) {
        close(fd);
        return FT_DEVICE_NOT_OPENED;
    }
    *pHandle = (FT_HANDLE)(uintptr_t)(i + 1);
    return FT_OK;
}

int FT_Close(FT_HANDLE h)
{
    struct slot *s;
    int fd = fd_of(h, &s);
    if (fd < 0) return FT_INVALID_HANDLE;
    pthread_mutex_lock(&lock);
    s->used = 0;
    pthread_mutex_unlock(&lock);
    close(fd);
    return FT_OK;
}

int FT_SetBaudRate(FT_HANDLE h, DWORD baud)
{
    struct slot *s;
    if (fd_of(h, &s) < 0) return FT_INVALID_HANDLE;
    s->baud = baud;
    return FT_OK;
}

int FT_SetDataCharacteristics(FT_HANDLE h, unsigned char wordLength, unsigned char stopBits,
                              unsigned char parity)
{
    struct slot *s;
    if (fd_of(h, &s) < 0) return FT_INVALID_HANDLE;
    s->bits = wordLength;
    s->stop = stopBits;
    s->parity = parity;
    return FT_OK;
}

int FT_SetTimeouts(FT_HANDLE h, DWORD readTimeoutMs, DWORD writeTimeoutMs)
{
    struct slot *s;
    (void)writeTimeoutMs;
    if (fd_of(h, &s) < 0) return FT_INVALID_HANDLE;
    read_timeout[s->index] = readTimeoutMs;
    return FT_OK;
}

int FT_Read(FT_HANDLE h, void *buf, DWORD toRead, DWORD *bytesReturned)
{
    struct slot *s;
    int fd = fd_of(h, &s);
    DWORD got = 0;
    *bytesReturned = 0;
    if (fd < 0) return FT_INVALID_HANDLE;
    long end = now_ms() + read_timeout[s->index];
    while (got < toRead) {
        long left = end - now_ms();
        struct pollfd p = { fd, POLLIN, 0 };
        if (poll(&p, 1, left > 0 ? (int)left : 0) <= 0) break;
        ssize_t n = recv(fd, (char *)buf + got, toRead - got, MSG_DONTWAIT);
        if (n == 0 || (n < 0 && errno != EAGAIN && errno != EINTR)) {
            *bytesReturned = got;
            return FT_IO_ERROR;
        }
        if (n > 0) got += n;
    }
    *bytesReturned = got;
    return FT_OK;
}

int FT_Write(FT_HANDLE h, void *buf, DWORD toWrite, DWORD *bytesWritten)
{
    int fd = fd_of(h, NULL);
    DWORD sent = 0;
    *bytesWritten = 0;
    if (fd < 0) return FT_INVALID_HANDLE;
    while (sent < toWrite) {
        ssize_t n = send(fd, (char *)buf + sent, toWrite - sent, MSG_NOSIGNAL);
        if (n < 0 && errno == EINTR) continue;
        if (n <= 0) return FT_IO_ERROR;
        sent += n;
        *bytesWritten = sent;
    }
    return FT_OK;
}

int FT_Purge(FT_HANDLE h, DWORD mask)
{
    char junk[512];
    int fd = fd_of(h, NULL);
    if (fd < 0) return FT_INVALID_HANDLE;
    if (mask & 1)
        while (recv(fd, junk, sizeof junk, MSG_DONTWAIT) > 0) ;
    return FT_OK;
}

int FT_GetQueueStatus(FT_HANDLE h, DWORD *rxBytes)
{
    struct pollfd p;
    char c;
    int fd = fd_of(h, NULL), n = 0;
    if (fd < 0) return FT_INVALID_HANDLE;
    p = (struct pollfd){ fd, POLLIN, 0 };
    if (poll(&p, 1, 0) > 0) {
        ssize_t r = recv(fd, &c, 1, MSG_PEEK | MSG_DONTWAIT);
        if (r == 0 || (r < 0 && errno != EAGAIN)) return FT_IO_ERROR;
    }
    ioctl(fd, FIONREAD, &n);
    *rxBytes = n;
    return FT_OK;
}
