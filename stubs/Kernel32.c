/* Stand-in for the serial-port calls of Windows' Kernel32.dll that GPSControl's SerialPort class
 * makes (its Declares stay as they are). Built as libKernel32.so, which Mono finds for
 * Lib "Kernel32" on LD_LIBRARY_PATH. CreateFile opens \\.\COMn as the file COMn in the folder
 * that KERNEL32_COM_DIR names; the line settings go to the terminal through termios where that
 * file is one, and succeed with no effect where it is not (a FIFO or a plain file).
 * A handle holds the descriptor in its low 10 bits and an open count above them, so that a
 * closed handle stays invalid when the descriptor is opened again, as on Windows. */
#include <fcntl.h>
#include <poll.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/ioctl.h>
#include <termios.h>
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

typedef struct { uint32_t Flags, cbInQue, cbOutQue; } COMSTAT;

#define INVALID_HANDLE_VALUE (-1)
#define GENERIC_READ 0x80000000u
#define GENERIC_WRITE 0x40000000u
#define PURGE_TXCLEAR 4
#define PURGE_RXCLEAR 8
#define SETRTS 3
#define CLRRTS 4
#define SETDTR 5
#define CLRDTR 6
#define FDS 1024

static int opened[FDS];      /* open count of each descriptor: the high part of its handle */
static int read_wait[FDS];   /* ReadTotalTimeoutConstant in ms; 0 waits for data */

static const struct { uint32_t rate; speed_t speed; } rates[] = {
    {110, B110}, {300, B300}, {600, B600}, {1200, B1200}, {2400, B2400}, {4800, B4800},
    {9600, B9600}, {19200, B19200}, {38400, B38400}, {57600, B57600}, {115200, B115200}};

static int fd_of(int handle)
{
    int fd = handle & (FDS - 1);
    return handle >= 0 && handle >> 10 == opened[fd] ? fd : -1;
}

static int terminal(int handle, struct termios *t)
{
    int fd = fd_of(handle);
    return fd >= 0 && isatty(fd) && tcgetattr(fd, t) == 0 ? fd : -1;
}

int CreateFile(const char *name, uint32_t access, int share, int security, int disposition,
               int flags, int template_file)
{
    const char *dir = getenv("KERNEL32_COM_DIR"), *port = strrchr(name, '\\');
    char path[4096];
    int fd, mode = (access & GENERIC_READ) ? ((access & GENERIC_WRITE) ? O_RDWR : O_RDONLY) : O_WRONLY;
    if (!dir || snprintf(path, sizeof path, "%s/%s", dir, port ? port + 1 : name) >= (int)sizeof path)
        return INVALID_HANDLE_VALUE;
    fd = open(path, mode | O_NOCTTY);
    if (fd < 0 || fd >= FDS) {
        if (fd >= 0) close(fd);
        return INVALID_HANDLE_VALUE;
    }
    opened[fd] = (opened[fd] + 1) % 0x100000;
    read_wait[fd] = 0;
    return opened[fd] << 10 | fd;
}

int CloseHandle(int handle)
{
    int fd = fd_of(handle);
    if (fd < 0) return 0;
    opened[fd] = (opened[fd] + 1) % 0x100000;
    return close(fd) == 0;
}

int ReadFile(int handle, uint8_t *buffer, int count, int *read_count, void *overlapped)
{
    int fd = fd_of(handle), wait = fd < 0 ? 0 : read_wait[fd];
    struct pollfd p = {fd, POLLIN, 0};
    ssize_t n = 0;
    *read_count = 0;
    if (fd < 0 || poll(&p, 1, wait ? wait : -1) < 0) return 0;
    if (fd_of(handle) < 0) return 0; /* closed by another thread while this one waited */
    if (p.revents & POLLIN) n = read(fd, buffer, count);
    if (n < 0) return 0;
    if (n == 0 && p.revents) usleep(wait * 1000); /* at the end of a file: a quiet line */
    *read_count = n;
    return 1;
}

int SetCommTimeouts(int handle, COMMTIMEOUTS *timeouts)
{
    int fd = fd_of(handle);
    if (fd < 0) return 0;
    read_wait[fd] = timeouts->ReadTotalTimeoutConstant;
    return 1;
}

int GetCommState(int handle, DCB *dcb)
{
    struct termios t;
    int fd = terminal(handle, &t);
    size_t i;
    if (fd_of(handle) < 0) return 0;
    if (fd < 0) return 1;
    for (i = 0; i < sizeof rates / sizeof rates[0]; i++)
        if (rates[i].speed == cfgetospeed(&t)) dcb->BaudRate = rates[i].rate;
    dcb->ByteSize = (t.c_cflag & CSIZE) == CS5 ? 5 : (t.c_cflag & CSIZE) == CS6 ? 6 : (t.c_cflag & CSIZE) == CS7 ? 7 : 8;
    dcb->Parity = !(t.c_cflag & PARENB) ? 0 : (t.c_cflag & CMSPAR) ? ((t.c_cflag & PARODD) ? 3 : 4) : ((t.c_cflag & PARODD) ? 1 : 2);
    dcb->StopBits = (t.c_cflag & CSTOPB) ? 2 : 0;
    return 1;
}

int SetCommState(int handle, DCB *dcb)
{
    static const tcflag_t sizes[] = {CS5, CS6, CS7, CS8};
    static const tcflag_t parities[] = {0, PARENB | PARODD, PARENB, PARENB | PARODD | CMSPAR, PARENB | CMSPAR};
    struct termios t;
    int fd = terminal(handle, &t);
    size_t i;
    if (fd_of(handle) < 0) return 0;
    if (fd < 0) return 1;
    if (dcb->ByteSize < 5 || dcb->ByteSize > 8 || dcb->Parity > 4) return 0;
    for (i = 0; i < sizeof rates / sizeof rates[0] && rates[i].rate != dcb->BaudRate; i++) ;
    if (i == sizeof rates / sizeof rates[0]) return 0;
    cfmakeraw(&t);
    cfsetspeed(&t, rates[i].speed);
    t.c_cflag &= ~(CSIZE | PARENB | PARODD | CMSPAR | CSTOPB);
    t.c_cflag |= CLOCAL | CREAD | sizes[dcb->ByteSize - 5] | parities[dcb->Parity] | (dcb->StopBits ? CSTOPB : 0);
    t.c_cc[VMIN] = 0;
    t.c_cc[VTIME] = 0;
    return tcsetattr(fd, TCSANOW, &t) == 0;
}

int SetupComm(int handle, int in_queue, int out_queue)
{
    return fd_of(handle) >= 0;
}

int PurgeComm(int handle, int flags)
{
    struct termios t;
    int fd = terminal(handle, &t);
    int queue = (flags & PURGE_RXCLEAR) ? ((flags & PURGE_TXCLEAR) ? TCIOFLUSH : TCIFLUSH) : TCOFLUSH;
    if (fd_of(handle) < 0) return 0;
    return fd < 0 || !(flags & (PURGE_RXCLEAR | PURGE_TXCLEAR)) || tcflush(fd, queue) == 0;
}

int EscapeCommFunction(int handle, int function)
{
    struct termios t;
    int fd = terminal(handle, &t);
    int line = (function == SETRTS || function == CLRRTS) ? TIOCM_RTS : TIOCM_DTR;
    if (fd_of(handle) < 0) return 0;
    if (fd < 0) return 1;
    return ioctl(fd, (function == SETRTS || function == SETDTR) ? TIOCMBIS : TIOCMBIC, &line) == 0;
}

int ClearCommError(int handle, int *errors, COMSTAT *stat)
{
    struct termios t;
    int fd = terminal(handle, &t), in = 0, out = 0;
    if (fd_of(handle) < 0) return 0;
    if (fd >= 0) {
        ioctl(fd, FIONREAD, &in);
        ioctl(fd, TIOCOUTQ, &out);
    }
    *errors = 0;
    memset(stat, 0, sizeof *stat);
    stat->cbInQue = in;
    stat->cbOutQue = out;
    return 1;
}
