/*
 * Stand-in for the IR receiver on serial port com4, loaded with LD_PRELOAD. The port is a
 * pseudo-terminal (com4 is a link to /dev/ptmx), which has no modem lines: where the real ioctl
 * refuses TIOCMGET, TIOCMSET, TIOCMBIS or TIOCMBIC with ENOTTY, this one keeps the line bits
 * itself. No receiver drives DCD, so no pulse ever arrives.
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>

static int line_bits;

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, ...);
    va_list ap;
    va_start(ap, request);
    int *bits = va_arg(ap, int *);
    va_end(ap);
    if (!real_ioctl)
        real_ioctl = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    int result = real_ioctl(fd, request, bits);
    if (result != -1 || errno != ENOTTY)
        return result;
    switch (request) {
    case TIOCMGET: *bits = line_bits; return 0;
    case TIOCMSET: line_bits = *bits; return 0;
    case TIOCMBIS: line_bits |= *bits; return 0;
    case TIOCMBIC: line_bits &= ~*bits; return 0;
    }
    return result;
}
