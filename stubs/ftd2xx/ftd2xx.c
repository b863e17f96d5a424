/*
 * Stand-in for FTDI's D2XX driver (FTD2XX.DLL) for this project.
 * Implements the FT_* entry points that Obtaza/cyneLin/USB.vb declares, shaped for how
 * Mono marshals those VB Declares:
 * string arguments arrive as char* buffers (VBByRefStr, len+1 bytes), handles and out-values are
 * int32, and in FT_ListDevices(BY_INDEX) the index is passed by value in the pointer slot.
 * Mono finds this file as libFTD2XX.DLL.so on LD_LIBRARY_PATH (or through a dllmap).
 *
 * Instead of USB it carries bytes over TCP to the instrument stand-in process.
 * Protocol (the instrument stand-in in stubs/instrument speaks the other side):
 *   The instrument listens on 127.0.0.1:$OBTAZA_INSTRUMENT_PORT. Port unset or refused => no devices.
 *   Handshake lines are ASCII ending in "\n" ("\r\n" tolerated).
 *   LIST:  client sends "LIST\n"; server answers one "<serial>\t<description>\n" line per
 *          instrument and a blank line "\n" at the end. Serial <= 15 chars, non-empty;
 *          description <= 63 chars. Index i of FT_ListDevices(BY_INDEX) = i-th line of the
 *          latest LIST. The connection is then closed.
 *   OPEN:  a new connection per FT_OpenEx: client sends "OPEN <serial>\n"; server answers
 *          "OK\n" and from the next byte on the connection is a raw byte pipe both ways
 *          (FT_Write -> instrument, instrument -> FT_GetQueueStatus/FT_Read), or "ERR\n" and
 *          closes (FT_OpenEx returns FT_DEVICE_NOT_FOUND). FT_Close closes the socket; the
 *          instrument closing it makes reads/writes return FT_IO_ERROR once drained.
 *
 * Build: gcc -shared -fPIC -O2 -Wall -o libFTD2XX.DLL.so ftd2xx.c -lpthread   (see Makefile)
 */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <unistd.h>
#include <poll.h>
#include <pthread.h>
#include <errno.h>
#include <sys/socket.h>
#include <netinet/tcp.h>
#include <arpa/inet.h>

enum { FT_OK = 0, FT_INVALID_HANDLE = 1, FT_DEVICE_NOT_FOUND = 2, FT_DEVICE_NOT_OPENED = 3,
       FT_IO_ERROR = 4, FT_INSUFFICIENT_RESOURCES = 5, FT_INVALID_PARAMETER = 6 };
#define FT_LIST_NUMBER_ONLY 0x80000000u
#define FT_LIST_BY_INDEX 0x40000000u
#define FT_OPEN_BY_SERIAL_NUMBER 1u
#define FT_OPEN_BY_DESCRIPTION 2u
#define FT_PURGE_RX 1u

#define MAX_DEV 32
#define MAX_HANDLES 16
#define NAME_LEN 64   /* D2XX contract: callers provide at least 64 bytes per string */

static struct { char serial[NAME_LEN], desc[NAME_LEN]; } devs[MAX_DEV];
static int ndevs = -1;                       /* -1: never listed */
static pthread_mutex_t list_lock = PTHREAD_MUTEX_INITIALIZER;

typedef struct {
    int used, fd, dead, timeout_ms;
    unsigned char *buf; size_t len, cap;     /* bytes received, not yet read */
    pthread_mutex_t lock;
} handle_t;
static handle_t hs[MAX_HANDLES];
static pthread_mutex_t slots_lock = PTHREAD_MUTEX_INITIALIZER;

/* Connects to the instrument; -1 if the port is unset/invalid or nobody listens. */
static int dial(void)
{
    const char *p = getenv("OBTAZA_INSTRUMENT_PORT");
    int port = p ? atoi(p) : 0;
    if (port <= 0 || port > 65535) return -1;
    int fd = socket(AF_INET, SOCK_STREAM, 0);
    if (fd < 0) return -1;
    struct sockaddr_in a = { .sin_family = AF_INET, .sin_port = htons((uint16_t)port) };
    a.sin_addr.s_addr = htonl(INADDR_LOOPBACK);
    struct timeval tv = { 2, 0 };            /* handshake replies must come within 2 s */
    int one = 1;
    setsockopt(fd, SOL_SOCKET, SO_RCVTIMEO, &tv, sizeof tv);
    setsockopt(fd, IPPROTO_TCP, TCP_NODELAY, &one, sizeof one);
    if (connect(fd, (struct sockaddr *)&a, sizeof a) < 0) { close(fd); return -1; }
    return fd;
}

static int send_all(int fd, const void *p, size_t n)
{
    const char *c = p;
    while (n > 0) {
        ssize_t k = send(fd, c, n, MSG_NOSIGNAL);
        if (k < 0 && errno == EINTR) continue;
        if (k <= 0) return -1;
        c += k; n -= (size_t)k;
    }
    return 0;
}

/* Reads one handshake line byte by byte (so no pipe bytes after it are consumed).
   Strips "\r\n"; returns its length, or -1 on EOF/timeout. */
static int read_line(int fd, char *s, int size)
{
    int n = 0;
    for (;;) {
        char c;
        ssize_t k = recv(fd, &c, 1, 0);
        if (k < 0 && errno == EINTR) continue;
        if (k <= 0) return -1;
        if (c == '\n') break;
        if (n < size - 1) s[n++] = c;
    }
    if (n > 0 && s[n - 1] == '\r') n--;
    s[n] = 0;
    return n;
}

/* Asks the instrument for its device list; caller holds list_lock. */
static void refresh_list(void)
{
    char line[256];
    ndevs = 0;
    int fd = dial();
    if (fd < 0) return;
    if (send_all(fd, "LIST\n", 5) == 0)
        while (read_line(fd, line, sizeof line) > 0) {
            char *tab = strchr(line, '\t');
            if (tab) *tab++ = 0;
            if (!line[0] || ndevs == MAX_DEV) continue;
            snprintf(devs[ndevs].serial, NAME_LEN, "%.63s", line);
            snprintf(devs[ndevs].desc, NAME_LEN, "%.63s", tab ? tab : "");
            ndevs++;
        }
    close(fd);
}

/* Locks and returns the open handle h (1-based), or NULL. */
static handle_t *get(int32_t h)
{
    if (h < 1 || h > MAX_HANDLES) return NULL;
    handle_t *x = &hs[h - 1];
    pthread_mutex_lock(&x->lock);
    if (x->used) return x;
    pthread_mutex_unlock(&x->lock);
    return NULL;
}

/* Moves whatever the socket holds into the handle's buffer without blocking; caller holds the lock. */
static void drain(handle_t *x)
{
    while (!x->dead) {
        if (x->cap - x->len < 4096) {
            unsigned char *b = realloc(x->buf, x->cap * 2 + 4096);
            if (!b) return;
            x->buf = b; x->cap = x->cap * 2 + 4096;
        }
        ssize_t k = recv(x->fd, x->buf + x->len, x->cap - x->len, MSG_DONTWAIT);
        if (k > 0) { x->len += (size_t)k; continue; }
        if (k < 0 && errno == EINTR) continue;
        if (k == 0 || (errno != EAGAIN && errno != EWOULDBLOCK)) x->dead = 1;
        return;
    }
}

int32_t FT_ListDevices(void *arg1, char *buf, uint32_t flags)
{
    int32_t r = FT_OK;
    pthread_mutex_lock(&list_lock);
    if (flags & FT_LIST_NUMBER_ONLY) {
        refresh_list();
        *(int32_t *)arg1 = ndevs;
    } else if (flags & FT_LIST_BY_INDEX) {
        int32_t i = (int32_t)(intptr_t)arg1;  /* index arrives by value in the pointer slot */
        if (ndevs < 0) refresh_list();
        if (i < 0 || i >= ndevs) r = FT_DEVICE_NOT_FOUND;
        else if (flags & FT_OPEN_BY_SERIAL_NUMBER) strcpy(buf, devs[i].serial);
        else if (flags & FT_OPEN_BY_DESCRIPTION) strcpy(buf, devs[i].desc);
        else r = FT_INVALID_PARAMETER;
    } else r = FT_INVALID_PARAMETER;
    pthread_mutex_unlock(&list_lock);
    return r;
}

int32_t FT_OpenEx(const char *arg, uint32_t flags, int32_t *handle)
{
    char line[NAME_LEN + 8], reply[16];
    if (!(flags & FT_OPEN_BY_SERIAL_NUMBER)) return FT_DEVICE_NOT_FOUND;
    int fd = dial();
    if (fd < 0) return FT_DEVICE_NOT_FOUND;
    int n = snprintf(line, sizeof line, "OPEN %.*s\n", NAME_LEN - 1, arg);
    if (send_all(fd, line, (size_t)n) < 0 || read_line(fd, reply, sizeof reply) < 0 || strcmp(reply, "OK")) {
        close(fd);
        return FT_DEVICE_NOT_FOUND;
    }
    pthread_mutex_lock(&slots_lock);
    for (int i = 0; i < MAX_HANDLES; i++) {
        handle_t *x = &hs[i];
        pthread_mutex_lock(&x->lock);
        if (!x->used) {
            x->used = 1; x->fd = fd; x->dead = 0; x->timeout_ms = 100; x->len = 0;
            pthread_mutex_unlock(&x->lock);
            pthread_mutex_unlock(&slots_lock);
            *handle = i + 1;
            return FT_OK;
        }
        pthread_mutex_unlock(&x->lock);
    }
    pthread_mutex_unlock(&slots_lock);
    close(fd);
    return FT_INSUFFICIENT_RESOURCES;
}

int32_t FT_Open(int32_t index, int32_t *handle)
{
    char serial[NAME_LEN];
    pthread_mutex_lock(&list_lock);
    if (ndevs < 0) refresh_list();
    int ok = index >= 0 && index < ndevs;
    if (ok) strcpy(serial, devs[index].serial);
    pthread_mutex_unlock(&list_lock);
    return ok ? FT_OpenEx(serial, FT_OPEN_BY_SERIAL_NUMBER, handle) : FT_DEVICE_NOT_FOUND;
}

int32_t FT_Close(int32_t h)
{
    handle_t *x = get(h);
    if (!x) return FT_INVALID_HANDLE;
    close(x->fd);
    x->used = 0; x->len = 0;
    pthread_mutex_unlock(&x->lock);
    return FT_OK;
}

int32_t FT_Write(int32_t h, const void *data, uint32_t n, int32_t *written)
{
    handle_t *x = get(h);
    if (!x) return FT_INVALID_HANDLE;
    int r = x->dead || send_all(x->fd, data, n) < 0 ? FT_IO_ERROR : FT_OK;
    *written = r == FT_OK ? (int32_t)n : 0;
    pthread_mutex_unlock(&x->lock);
    return r;
}

int32_t FT_GetQueueStatus(int32_t h, int32_t *rx)
{
    handle_t *x = get(h);
    if (!x) return FT_INVALID_HANDLE;
    drain(x);
    *rx = (int32_t)x->len;
    int r = x->dead && x->len == 0 ? FT_IO_ERROR : FT_OK;
    pthread_mutex_unlock(&x->lock);
    return r;
}

/* Hands out what is already received; only when nothing is, waits up to the read timeout. */
int32_t FT_Read(int32_t h, void *data, uint32_t n, int32_t *got)
{
    handle_t *x = get(h);
    if (!x) return FT_INVALID_HANDLE;
    drain(x);
    if (x->len == 0 && !x->dead && n > 0) {
        struct pollfd p = { .fd = x->fd, .events = POLLIN };
        int fd = x->fd, t = x->timeout_ms;
        pthread_mutex_unlock(&x->lock);      /* let writers through while waiting */
        poll(&p, 1, t);
        if (!(x = get(h)) || x->fd != fd) { if (x) pthread_mutex_unlock(&x->lock); *got = 0; return FT_IO_ERROR; }
        drain(x);
    }
    size_t k = x->len < n ? x->len : n;
    memcpy(data, x->buf, k);
    memmove(x->buf, x->buf + k, x->len - k);
    x->len -= k;
    *got = (int32_t)k;
    int r = k == 0 && x->dead ? FT_IO_ERROR : FT_OK;
    pthread_mutex_unlock(&x->lock);
    return r;
}

int32_t FT_Purge(int32_t h, uint32_t mask)
{
    handle_t *x = get(h);
    if (!x) return FT_INVALID_HANDLE;
    if (mask & FT_PURGE_RX) { drain(x); x->len = 0; }
    pthread_mutex_unlock(&x->lock);
    return FT_OK;   /* TX: writes go out synchronously, nothing is queued */
}

int32_t FT_SetTimeouts(int32_t h, int32_t read_ms, int32_t write_ms)
{
    handle_t *x = get(h);
    if (!x) return FT_INVALID_HANDLE;
    x->timeout_ms = read_ms;
    pthread_mutex_unlock(&x->lock);
    return FT_OK;
}

int32_t FT_GetStatus(int32_t h, int32_t *rx, int32_t *tx, int32_t *events)
{
    *tx = 0; *events = 0;
    return FT_GetQueueStatus(h, rx);
}

int32_t FT_GetEventStatus(int32_t h, int32_t *events) { *events = 0; return FT_OK; }
int32_t FT_ResetDevice(int32_t h) { return FT_OK; }
int32_t FT_SetUSBParameters(int32_t h, int32_t in_size, int32_t out_size) { return FT_OK; }
