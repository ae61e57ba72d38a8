/*
 * Stand-in for the Windows kernel32.dll, which cannot be had outside Windows.
 * MegaPipe.dll.config sends MegaPipe's kernel32 calls here when it runs under Mono.
 * Only the functions that MegaPipe calls are here, and they do the real work with POSIX calls:
 * files, and serial ports as terminals ("\\.\NAME" opens $COMPORT_DIR/NAME, else /dev/NAME).
 * Handles come from a table of this library's own and are never reused, so closing a stale
 * handle closes nothing and returns FALSE.
 */
#include <errno.h>
#include <fcntl.h>
#include <poll.h>
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/ioctl.h>
#include <sys/stat.h>
#include <termios.h>
#include <time.h>
#include <unistd.h>

typedef struct {
    uint32_t DCBlength, BaudRate, Bits;
    uint16_t wReserved, XonLim, XoffLim;
    uint8_t ByteSize, Parity, StopBits;
    char XonChar, XoffChar, ErrorChar, EofChar, EvtChar;
    uint16_t wReserved1;
} DCB;

typedef struct {
    uint32_t ReadIntervalTimeout, ReadTotalTimeoutMultiplier, ReadTotalTimeoutConstant;
    uint32_t WriteTotalTimeoutMultiplier, WriteTotalTimeoutConstant;
} COMMTIMEOUTS;

typedef struct {
    uint32_t fBitFields, cbInQue, cbOutQue;
} COMSTAT;

#define MAX_HANDLES 65536
#define FIRST_HANDLE 256
#define INVALID ((intptr_t)-1)

typedef struct {
    int fd;
    int is_port;
    COMMTIMEOUTS timeouts;
} Entry;

static Entry table[MAX_HANDLES];
static int next_handle = FIRST_HANDLE;
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;

/* The entry of an open handle, or NULL. Callers pass handles as 32-bit values. */
static Entry *entry(intptr_t h)
{
    int32_t n = (int32_t)h;
    if (n < FIRST_HANDLE || n >= MAX_HANDLES || table[n].fd < 0 || n >= next_handle)
        return NULL;
    return &table[n];
}

static intptr_t add_handle(int fd, int is_port)
{
    pthread_mutex_lock(&lock);
    int n = next_handle < MAX_HANDLES ? next_handle++ : -1;
    if (n > 0) {
        table[n].fd = fd;
        table[n].is_port = is_port;
        memset(&table[n].timeouts, 0, sizeof table[n].timeouts);
    }
    pthread_mutex_unlock(&lock);
    if (n < 0) {
        close(fd);
        return INVALID;
    }
    return n;
}

static long now_ms(void)
{
    struct timespec ts;
    clock_gettime(CLOCK_MONOTONIC, &ts);
    return ts.tv_sec * 1000L + ts.tv_nsec / 1000000L;
}

static intptr_t open_port(const char *name)
{
    const char *dir = getenv("COMPORT_DIR");
    char path[4096];
    snprintf(path, sizeof path, "%s/%s", dir && *dir ? dir : "/dev", name);
    int fd = open(path, O_RDWR | O_NOCTTY | O_NONBLOCK);
    if (fd < 0)
        return INVALID;
    struct termios t;
    if (tcgetattr(fd, &t) != 0) {
        close(fd);
        return INVALID;
    }
    cfmakeraw(&t);
    t.c_cflag |= CLOCAL | CREAD;
    tcsetattr(fd, TCSANOW, &t);
    fcntl(fd, F_SETFL, fcntl(fd, F_GETFL) & ~O_NONBLOCK);
    return add_handle(fd, 1);
}

intptr_t CreateFile(const char *name, uint32_t access, uint32_t share, int32_t security,
                    uint32_t disposition, uint32_t flags, int32_t templ)
{
    if (name == NULL)
        return INVALID;
    if (strncmp(name, "\\\\.\\", 4) == 0)
        return open_port(name + 4);
    char path[4096];
    snprintf(path, sizeof path, "%s", name);
    for (char *p = path; *p; p++)
        if (*p == '\\')
            *p = '/';
    int mode = (access & 0x80000000u) && (access & 0x40000000u) ? O_RDWR
             : (access & 0x40000000u) ? O_WRONLY : O_RDONLY;
    if (disposition == 2)
        mode |= O_CREAT | O_TRUNC;
    int fd = open(path, mode | O_CLOEXEC, 0644);
    if (fd < 0)
        return INVALID;
    struct stat st;
    if (fstat(fd, &st) != 0 || S_ISDIR(st.st_mode)) {
        close(fd);
        return INVALID;
    }
    return add_handle(fd, 0);
}

intptr_t CreateFileA(const char *name, uint32_t access, uint32_t share, int32_t security,
                     uint32_t disposition, uint32_t flags, int32_t templ)
{
    return CreateFile(name, access, share, security, disposition, flags, templ);
}

int32_t CloseHandle(intptr_t h)
{
    pthread_mutex_lock(&lock);
    Entry *e = entry(h);
    int fd = e ? e->fd : -1;
    if (e)
        e->fd = -1;
    pthread_mutex_unlock(&lock);
    if (fd < 0)
        return 0;
    close(fd);
    return 1;
}

/* A port read ends when count bytes came, when the line is silent for the interval timeout
 * after the first byte, or when the total timeout (multiplier * count + constant) runs out. */
static int read_port(Entry *e, uint8_t *buf, uint32_t count)
{
    COMMTIMEOUTS t = e->timeouts;
    uint32_t got = 0;
    int immediate = t.ReadIntervalTimeout == 0xFFFFFFFFu && t.ReadTotalTimeoutMultiplier == 0
                    && t.ReadTotalTimeoutConstant == 0;
    long total = (long)t.ReadTotalTimeoutMultiplier * count + t.ReadTotalTimeoutConstant;
    long deadline = now_ms() + total;
    while (got < count) {
        int wait = -1;
        if (immediate)
            wait = 0;
        else if (total > 0)
            wait = (int)(deadline - now_ms() > 0 ? deadline - now_ms() : 0);
        if (got > 0 && t.ReadIntervalTimeout > 0 && !immediate
            && (wait < 0 || (long)t.ReadIntervalTimeout < wait))
            wait = (int)t.ReadIntervalTimeout;
        struct pollfd p = { e->fd, POLLIN, 0 };
        int r = poll(&p, 1, wait);
        if (r < 0 && errno == EINTR)
            continue;
        if (r <= 0 || !(p.revents & POLLIN))
            break;
        ssize_t n = read(e->fd, buf + got, count - got);
        if (n <= 0)
            break;
        got += (uint32_t)n;
    }
    return (int)got;
}

int32_t ReadFile(intptr_t h, uint8_t *buf, uint32_t count, uint32_t *done, int32_t overlapped)
{
    Entry *e = entry(h);
    if (done)
        *done = 0;
    if (e == NULL)
        return 0;
    if (e->is_port) {
        int n = read_port(e, buf, count);
        if (done)
            *done = (uint32_t)n;
        return 1;
    }
    uint32_t got = 0;
    while (got < count) {
        ssize_t n = read(e->fd, buf + got, count - got);
        if (n < 0 && errno == EINTR)
            continue;
        if (n < 0)
            return 0;
        if (n == 0)
            break;
        got += (uint32_t)n;
    }
    if (done)
        *done = got;
    return 1;
}

int32_t WriteFile(intptr_t h, const uint8_t *buf, uint32_t count, uint32_t *done, int32_t overlapped)
{
    Entry *e = entry(h);
    if (done)
        *done = 0;
    if (e == NULL)
        return 0;
    uint32_t put = 0;
    while (put < count) {
        ssize_t n = write(e->fd, buf + put, count - put);
        if (n < 0 && errno == EINTR)
            continue;
        if (n <= 0)
            break;
        put += (uint32_t)n;
    }
    if (done)
        *done = put;
    return put == count;
}

uint32_t GetFileSize(intptr_t h, uint32_t *high)
{
    Entry *e = entry(h);
    struct stat st;
    if (e == NULL || fstat(e->fd, &st) != 0)
        return 0xFFFFFFFFu;
    if (high)
        *high = (uint32_t)((uint64_t)st.st_size >> 32);
    return (uint32_t)st.st_size;
}

uint32_t SetFilePointer(intptr_t h, int32_t distance, int32_t distance_high, uint32_t method)
{
    Entry *e = entry(h);
    if (e == NULL || method > 2)
        return 0xFFFFFFFFu;
    off_t pos = lseek(e->fd, distance, method == 0 ? SEEK_SET : method == 1 ? SEEK_CUR : SEEK_END);
    return pos < 0 ? 0xFFFFFFFFu : (uint32_t)pos;
}

void Sleep(uint32_t ms)
{
    struct timespec ts = { ms / 1000, (long)(ms % 1000) * 1000000L };
    while (nanosleep(&ts, &ts) != 0 && errno == EINTR)
        ;
}

static Entry *port(intptr_t h)
{
    Entry *e = entry(h);
    return e && e->is_port ? e : NULL;
}

int32_t SetupComm(intptr_t h, uint32_t in_queue, uint32_t out_queue)
{
    return port(h) != NULL;
}

int32_t SetCommMask(intptr_t h, uint32_t mask)
{
    return port(h) != NULL;
}

int32_t SetCommTimeouts(intptr_t h, const COMMTIMEOUTS *t)
{
    Entry *e = port(h);
    if (e == NULL || t == NULL)
        return 0;
    e->timeouts = *t;
    return 1;
}

static const struct { uint32_t rate; speed_t code; } speeds[] = {
    {110, B110}, {300, B300}, {600, B600}, {1200, B1200}, {2400, B2400}, {4800, B4800},
    {9600, B9600}, {19200, B19200}, {38400, B38400}, {57600, B57600}, {115200, B115200},
    {230400, B230400}, {460800, B460800}, {921600, B921600},
};

int32_t GetCommState(intptr_t h, DCB *d)
{
    Entry *e = port(h);
    struct termios t;
    if (e == NULL || d == NULL || tcgetattr(e->fd, &t) != 0)
        return 0;
    memset(d, 0, sizeof *d);
    d->DCBlength = sizeof *d;
    for (size_t i = 0; i < sizeof speeds / sizeof speeds[0]; i++)
        if (speeds[i].code == cfgetospeed(&t))
            d->BaudRate = speeds[i].rate;
    tcflag_t size = t.c_cflag & CSIZE;
    d->ByteSize = size == CS5 ? 5 : size == CS6 ? 6 : size == CS7 ? 7 : 8;
    d->Parity = !(t.c_cflag & PARENB) ? 0
              : (t.c_cflag & CMSPAR) ? ((t.c_cflag & PARODD) ? 3 : 4)
              : (t.c_cflag & PARODD) ? 1 : 2;
    d->StopBits = (t.c_cflag & CSTOPB) ? 2 : 0;
    d->Bits = 1;
    if (t.c_cflag & CRTSCTS)
        d->Bits |= 0x4 | 0x2000;
    if (t.c_iflag & IXON)
        d->Bits |= 0x100;
    if (t.c_iflag & IXOFF)
        d->Bits |= 0x200;
    d->XonChar = (char)t.c_cc[VSTART];
    d->XoffChar = (char)t.c_cc[VSTOP];
    return 1;
}

int32_t SetCommState(intptr_t h, const DCB *d)
{
    Entry *e = port(h);
    struct termios t;
    if (e == NULL || d == NULL || tcgetattr(e->fd, &t) != 0)
        return 0;
    speed_t speed = 0;
    for (size_t i = 0; i < sizeof speeds / sizeof speeds[0]; i++)
        if (speeds[i].rate == d->BaudRate)
            speed = speeds[i].code;
    if (speed == 0 || d->ByteSize < 5 || d->ByteSize > 8 || d->Parity > 4 || d->StopBits > 2)
        return 0;
    cfsetispeed(&t, speed);
    cfsetospeed(&t, speed);
    t.c_cflag &= ~(CSIZE | PARENB | PARODD | CMSPAR | CSTOPB | CRTSCTS);
    t.c_cflag |= d->ByteSize == 5 ? CS5 : d->ByteSize == 6 ? CS6 : d->ByteSize == 7 ? CS7 : CS8;
    if (d->Parity != 0)
        t.c_cflag |= PARENB | (d->Parity == 1 || d->Parity == 3 ? PARODD : 0)
                     | (d->Parity >= 3 ? CMSPAR : 0);
    if (d->StopBits != 0)
        t.c_cflag |= CSTOPB;
    if (d->Bits & 0x4)
        t.c_cflag |= CRTSCTS;
    t.c_iflag &= ~(IXON | IXOFF);
    if (d->Bits & 0x100)
        t.c_iflag |= IXON;
    if (d->Bits & 0x200)
        t.c_iflag |= IXOFF;
    t.c_cc[VSTART] = (cc_t)d->XonChar;
    t.c_cc[VSTOP] = (cc_t)d->XoffChar;
    return tcsetattr(e->fd, TCSANOW, &t) == 0;
}

int32_t ClearCommError(intptr_t h, uint32_t *errors, COMSTAT *stat)
{
    Entry *e = port(h);
    int waiting = 0;
    if (errors)
        *errors = 0;
    if (e == NULL || ioctl(e->fd, FIONREAD, &waiting) != 0)
        return 0;
    if (stat) {
        memset(stat, 0, sizeof *stat);
        stat->cbInQue = (uint32_t)waiting;
    }
    return 1;
}

int32_t PurgeComm(intptr_t h, uint32_t flags)
{
    Entry *e = port(h);
    if (e == NULL)
        return 0;
    if (flags & 0x8)
        tcflush(e->fd, TCIFLUSH);
    if (flags & 0x4)
        tcflush(e->fd, TCOFLUSH);
    return 1;
}
