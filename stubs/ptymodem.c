/*
 * Stand-in for a serial device's modem-control lines (DTR, RTS, ...) and line settings, loaded
 * with LD_PRELOAD. A pseudo-terminal has no such lines, so TIOCMGET, TIOCMSET, TIOCMBIS and
 * TIOCMBIC fail on it and System.IO.Ports cannot open it. Where the real call fails on a
 * pseudo-terminal, this library answers instead, keeping the line state per file descriptor;
 * every other call goes to the real ioctl. A pseudo-terminal also holds only 8 data bits and no
 * parity, so tcsetattr on one remembers the data bits and parity per file descriptor, as a UART
 * would, and hands the pty 8 data bits without parity; tcgetattr reports what was set. The far
 * end of the line is the other side of a socat pty pair.
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <string.h>
#include <sys/ioctl.h>
#include <termios.h>
#include <unistd.h>

#define MAXFD 4096
#define FRAMING (CSIZE | PARENB | PARODD | CMSPAR)
#define REMEMBERED 0x80000000u /* outside FRAMING: marks a descriptor whose settings were set */

static int lines[MAXFD];
static tcflag_t framing[MAXFD];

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

int tcsetattr(int fd, int action, const struct termios *settings)
{
    static int (*real_tcsetattr)(int, int, const struct termios *);
    if (!real_tcsetattr)
        real_tcsetattr = (int (*)(int, int, const struct termios *))dlsym(RTLD_NEXT, "tcsetattr");
    int saved = errno, pty = settings && is_pty(fd);
    errno = saved;
    if (!pty)
        return real_tcsetattr(fd, action, settings);

    struct termios eight = *settings;
    eight.c_cflag = (eight.c_cflag & ~FRAMING) | CS8;
    int result = real_tcsetattr(fd, action, &eight);
    if (result == 0)
        framing[fd] = (settings->c_cflag & FRAMING) | REMEMBERED;
    return result;
}

int tcgetattr(int fd, struct termios *settings)
{
    static int (*real_tcgetattr)(int, struct termios *);
    if (!real_tcgetattr)
        real_tcgetattr = (int (*)(int, struct termios *))dlsym(RTLD_NEXT, "tcgetattr");
    int result = real_tcgetattr(fd, settings);
    if (result == 0 && is_pty(fd) && framing[fd])
        settings->c_cflag = (settings->c_cflag & ~FRAMING) | (framing[fd] & FRAMING);
    return result;
}
