/*
 * Stand-in for the Windows kernel32 calls that CodecControl and CodecSrv make (not the real
 * kernel32). Mono loads it through the dllmap in each program's App.config. It holds only the
 * entry points the code calls: GetComputerNameA for the licence check, and the event and serial
 * calls of clsRS232. "COMn" opens the device named by the environment variable COMn, else
 * /dev/ttyS<n-1>. A reader thread per port buffers the incoming bytes; ReadFile takes them from
 * that buffer, and the EvtChar (or any byte without one) signals the event of WaitCommEvent.
 * Handles are small integers; -1 is failure. Structures passed by the marshaller are copied in
 * and out, so all state lives here and no caller buffer is written after its call returns.
 */
#include <errno.h>
#include <fcntl.h>
#include <poll.h>
#include <pthread.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <termios.h>
#include <time.h>
#include <unistd.h>

#define MAX_HANDLES 256
#define WAIT_OBJECT_0 0
#define WAIT_TIMEOUT 258
#define ERROR_INVALID_HANDLE 6
#define ERROR_TIMEOUT 1460

typedef struct {
    int DCBlength, BaudRate, Bits1;
    short wReserved, XonLim, XoffLim;
    unsigned char ByteSize, Parity, StopBits, XonChar, XoffChar, ErrorChar, EofChar, EvtChar;
    short wReserved2;
} __attribute__((packed)) DCB;

typedef struct {
    int ReadIntervalTimeout, ReadTotalTimeoutMultiplier, ReadTotalTimeoutConstant;
    int WriteTotalTimeoutMultiplier, WriteTotalTimeoutConstant;
} COMMTIMEOUTS;

typedef struct {
    int Internal, InternalHigh, Offset, OffsetHigh, hEvent;
} OVERLAPPED;

typedef struct {
    int used, is_port;
    /* event */
    int signalled, manual;
    /* port */
    int fd, baud, evtchar, read_timeout, armed_event, pending, closing;
    unsigned char *buf;
    size_t len, cap;
    pthread_t reader;
} handle_t;

static handle_t handles[MAX_HANDLES];
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static pthread_cond_t changed = PTHREAD_COND_INITIALIZER;
static __thread int last_error;

static handle_t *get(int h, int is_port)
{
    if (h < 1 || h >= MAX_HANDLES || !handles[h].used || handles[h].is_port != is_port)
        return NULL;
    return &handles[h];
}

static int new_handle(int is_port)
{
    for (int h = 1; h < MAX_HANDLES; h++)
        if (!handles[h].used) {
            memset(&handles[h], 0, sizeof handles[h]);
            handles[h].used = 1;
            handles[h].is_port = is_port;
            return h;
        }
    return -1;
}

static void set_event_locked(int h)
{
    handle_t *e = get(h, 0);
    if (e) {
        e->signalled = 1;
        pthread_cond_broadcast(&changed);
    }
}

static void deadline(struct timespec *ts, int ms)
{
    clock_gettime(CLOCK_REALTIME, ts);
    ts->tv_sec += ms / 1000;
    ts->tv_nsec += (long)(ms % 1000) * 1000000L;
    if (ts->tv_nsec >= 1000000000L) {
        ts->tv_sec++;
        ts->tv_nsec -= 1000000000L;
    }
}

int GetComputerNameA(char *buffer, int *size)
{
    char name[256];
    if (gethostname(name, sizeof name) != 0)
        return 0;
    name[sizeof name - 1] = 0;
    int len = (int)strlen(name);
    if (*size < len + 1) {
        *size = len + 1;
        last_error = 111; /* ERROR_BUFFER_OVERFLOW */
        return 0;
    }
    memcpy(buffer, name, len + 1);
    *size = len;
    return 1;
}

int CreateEvent(int attributes, int manual_reset, int initial_state, const char *name)
{
    pthread_mutex_lock(&lock);
    int h = new_handle(0);
    if (h > 0) {
        handles[h].manual = manual_reset;
        handles[h].signalled = initial_state;
    }
    pthread_mutex_unlock(&lock);
    return h;
}

int ResetEvent(int h)
{
    pthread_mutex_lock(&lock);
    handle_t *e = get(h, 0);
    if (e)
        e->signalled = 0;
    pthread_mutex_unlock(&lock);
    return e != NULL;
}

int WaitForSingleObject(int h, int ms)
{
    struct timespec ts;
    int result = WAIT_TIMEOUT;
    deadline(&ts, ms < 0 ? 0 : ms);
    pthread_mutex_lock(&lock);
    for (;;) {
        handle_t *e = get(h, 0);
        if (!e) {
            result = -1;
            break;
        }
        if (e->signalled) {
            if (!e->manual)
                e->signalled = 0;
            result = WAIT_OBJECT_0;
            break;
        }
        int rc = ms < 0 ? pthread_cond_wait(&changed, &lock) : pthread_cond_timedwait(&changed, &lock, &ts);
        if (rc == ETIMEDOUT)
            break;
    }
    pthread_mutex_unlock(&lock);
    return result;
}

static void *reader_main(void *arg)
{
    int h = (int)(long)arg;
    unsigned char chunk[256];
    for (;;) {
        pthread_mutex_lock(&lock);
        int fd = handles[h].fd, closing = handles[h].closing;
        pthread_mutex_unlock(&lock);
        if (closing)
            break;
        struct pollfd p = { fd, POLLIN, 0 };
        if (poll(&p, 1, 100) <= 0)
            continue;
        ssize_t n = read(fd, chunk, sizeof chunk);
        if (n <= 0) {
            usleep(100000); /* the other side of the line is gone for now */
            continue;
        }
        pthread_mutex_lock(&lock);
        handle_t *port = &handles[h];
        if (port->len + n > port->cap) {
            port->cap = (port->len + n) * 2;
            port->buf = realloc(port->buf, port->cap);
        }
        memcpy(port->buf + port->len, chunk, n);
        port->len += n;
        for (ssize_t i = 0; i < n; i++)
            if (port->evtchar == 0 || chunk[i] == port->evtchar) {
                if (port->armed_event > 0) {
                    set_event_locked(port->armed_event);
                    port->armed_event = 0;
                } else {
                    port->pending = 1;
                }
                break;
            }
        pthread_cond_broadcast(&changed);
        pthread_mutex_unlock(&lock);
    }
    return NULL;
}

int CreateFile(const char *name, int access, int share, int security, int creation, int flags, int template_file)
{
    char path[512];
    int n;
    if (sscanf(name, "COM%d", &n) != 1 || n < 1) {
        last_error = 2;
        return -1;
    }
    const char *configured = getenv(name);
    if (configured && *configured)
        snprintf(path, sizeof path, "%s", configured);
    else
        snprintf(path, sizeof path, "/dev/ttyS%d", n - 1);
    int fd = open(path, O_RDWR | O_NOCTTY | O_NONBLOCK);
    if (fd < 0) {
        last_error = 2; /* ERROR_FILE_NOT_FOUND */
        return -1;
    }
    struct termios t;
    if (tcgetattr(fd, &t) == 0) {
        cfmakeraw(&t);
        tcsetattr(fd, TCSANOW, &t);
    }
    pthread_mutex_lock(&lock);
    int h = new_handle(1);
    if (h > 0) {
        handles[h].fd = fd;
        handles[h].baud = 9600;
        handles[h].read_timeout = 100;
        pthread_create(&handles[h].reader, NULL, reader_main, (void *)(long)h);
    } else {
        close(fd);
    }
    pthread_mutex_unlock(&lock);
    return h;
}

int CloseHandle(int h)
{
    pthread_mutex_lock(&lock);
    handle_t *x = get(h, 1);
    if (!x)
        x = get(h, 0);
    if (!x) {
        pthread_mutex_unlock(&lock);
        last_error = ERROR_INVALID_HANDLE;
        return 0;
    }
    if (x->is_port) {
        x->closing = 1;
        pthread_t reader = x->reader;
        pthread_mutex_unlock(&lock);
        pthread_join(reader, NULL);
        pthread_mutex_lock(&lock);
        close(x->fd);
        free(x->buf);
    }
    x->used = 0;
    pthread_cond_broadcast(&changed);
    pthread_mutex_unlock(&lock);
    return 1;
}

int ClearCommError(int h, int errors, int status)
{
    pthread_mutex_lock(&lock);
    int ok = get(h, 1) != NULL;
    pthread_mutex_unlock(&lock);
    return ok;
}

int PurgeComm(int h, int flags)
{
    pthread_mutex_lock(&lock);
    handle_t *port = get(h, 1);
    if (port) {
        if (flags & 8) /* PURGE_RXCLEAR */
            port->len = 0;
        tcflush(port->fd, (flags & 8) && (flags & 4) ? TCIOFLUSH : (flags & 8) ? TCIFLUSH : TCOFLUSH);
    }
    pthread_mutex_unlock(&lock);
    return port != NULL;
}

static speed_t speed_of(int baud)
{
    static const struct { int baud; speed_t speed; } table[] = {
        {1200, B1200}, {2400, B2400}, {4800, B4800}, {9600, B9600}, {19200, B19200},
        {38400, B38400}, {57600, B57600}, {115200, B115200}};
    for (size_t i = 0; i < sizeof table / sizeof table[0]; i++)
        if (table[i].baud == baud)
            return table[i].speed;
    return B9600;
}

int GetCommState(int h, DCB *dcb)
{
    pthread_mutex_lock(&lock);
    handle_t *port = get(h, 1);
    if (port) {
        memset(dcb, 0, sizeof *dcb);
        dcb->DCBlength = sizeof *dcb;
        dcb->BaudRate = port->baud;
        dcb->ByteSize = 8;
        dcb->EvtChar = (unsigned char)port->evtchar;
    }
    pthread_mutex_unlock(&lock);
    return port != NULL;
}

int SetCommState(int h, DCB *dcb)
{
    pthread_mutex_lock(&lock);
    handle_t *port = get(h, 1);
    if (port) {
        struct termios t;
        port->baud = dcb->BaudRate;
        port->evtchar = dcb->EvtChar;
        if (tcgetattr(port->fd, &t) == 0) {
            cfsetispeed(&t, speed_of(dcb->BaudRate));
            cfsetospeed(&t, speed_of(dcb->BaudRate));
            tcsetattr(port->fd, TCSANOW, &t);
        }
    }
    pthread_mutex_unlock(&lock);
    return port != NULL;
}

int SetupComm(int h, int in_queue, int out_queue)
{
    return ClearCommError(h, 0, 0);
}

int SetCommTimeouts(int h, COMMTIMEOUTS *timeouts)
{
    pthread_mutex_lock(&lock);
    handle_t *port = get(h, 1);
    if (port)
        port->read_timeout = timeouts->ReadTotalTimeoutConstant;
    pthread_mutex_unlock(&lock);
    return port != NULL;
}

int SetCommMask(int h, int mask)
{
    return ClearCommError(h, 0, 0);
}

int WaitCommEvent(int h, int *mask, OVERLAPPED *overlapped)
{
    pthread_mutex_lock(&lock);
    handle_t *port = get(h, 1);
    if (port) {
        if (port->pending) {
            port->pending = 0;
            set_event_locked(overlapped->hEvent);
        } else {
            port->armed_event = overlapped->hEvent;
        }
        last_error = 997; /* ERROR_IO_PENDING */
    } else {
        last_error = ERROR_INVALID_HANDLE;
    }
    pthread_mutex_unlock(&lock);
    return 0;
}

int ReadFile(int h, unsigned char *buffer, int count, int *read_count, OVERLAPPED *overlapped)
{
    struct timespec ts;
    *read_count = 0;
    pthread_mutex_lock(&lock);
    handle_t *port = get(h, 1);
    if (port)
        deadline(&ts, port->read_timeout);
    while ((port = get(h, 1)) && port->len == 0 && !port->closing)
        if (pthread_cond_timedwait(&changed, &lock, &ts) == ETIMEDOUT)
            break;
    if (!port || port->len == 0) {
        pthread_mutex_unlock(&lock);
        last_error = port ? ERROR_TIMEOUT : ERROR_INVALID_HANDLE;
        return 0;
    }
    int n = count < (int)port->len ? count : (int)port->len;
    memcpy(buffer, port->buf, n);
    memmove(port->buf, port->buf + n, port->len - n);
    port->len -= n;
    pthread_mutex_unlock(&lock);
    *read_count = n;
    return 1;
}

int WriteFile(int h, const unsigned char *buffer, int count, int *written, OVERLAPPED *overlapped)
{
    pthread_mutex_lock(&lock);
    handle_t *port = get(h, 1);
    int fd = port ? port->fd : -1;
    pthread_mutex_unlock(&lock);
    *written = 0;
    if (fd < 0) {
        last_error = ERROR_INVALID_HANDLE;
        return 0;
    }
    while (*written < count) {
        ssize_t n = write(fd, buffer + *written, count - *written);
        if (n > 0) {
            *written += (int)n;
        } else if (n < 0 && errno == EAGAIN) {
            struct pollfd p = { fd, POLLOUT, 0 };
            poll(&p, 1, 100);
        } else {
            last_error = 29; /* ERROR_WRITE_FAULT */
            return 0;
        }
    }
    return 1;
}

int GetOverlappedResult(int h, OVERLAPPED *overlapped, int *transferred, int wait)
{
    *transferred = 0;
    return 0;
}

int GetLastError(void)
{
    return last_error;
}

int FormatMessageA(int flags, int source, int message_id, int language_id, char *buffer, int size, int arguments)
{
    int n = snprintf(buffer, size, " (error %d)", message_id);
    return n < size ? n : size - 1;
}
