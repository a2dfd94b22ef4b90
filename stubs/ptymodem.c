/*
 * Stand-in for a serial device's modem-control lines (DTR, RTS, ...), loaded with LD_PRELOAD.
 * A pseudo-terminal has no such lines, so TIOCMGET, TIOCMSET, TIOCMBIS and TIOCMBIC fail on it
 * and System.IO.Ports cannot open it. Where the real call fails on a pseudo-terminal, this
 * library answers instead, keeping the line state per file descriptor; every other call goes
 * to the real ioctl. The far end of the line is the other side of a socat pty pair.
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <string.h>
#include <sys/ioctl.h>
#include <unistd.h>

#define MAXFD 4096

static int lines[MAXFD];

static int is_pty(int fd)
{
    char name[64];
    return fd >= 0 && fd < MAXFD && ttyname_r(fd, name, sizeof name) == 0 && strncmp(name, "/dev/pts/", 9) == 0;
}

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, ...);
    va_list args;
    va_start(args, request);
    void *arg = va_arg(args, void *);
    va_end(args);
    if (!real_ioctl)
        real_ioctl = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");

    int saved = errno, result = real_ioctl(fd, request, arg);
    int modem = request == TIOCMGET || request == TIOCMSET || request == TIOCMBIS || request == TIOCMBIC;
    if (result == 0 || !modem || !arg || !is_pty(fd))
        return result;

    int *bits = arg;
    if (request == TIOCMGET)
        *bits = lines[fd];
    else if (request == TIOCMSET)
        lines[fd] = *bits;
    else if (request == TIOCMBIS)
        lines[fd] |= *bits;
    else
        lines[fd] &= ~*bits;
    errno = saved;
    return 0;
}
