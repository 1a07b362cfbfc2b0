/*
 * Stand-in for the modem control lines of a serial port, for trying and testing Modbus RTU
 * over a pseudo-terminal pair (socat) instead of a serial cable.
 *
 * Mono's SerialPort sets the RTS and DTR lines when it opens a port, and a pseudo-terminal has
 * no such lines, so the open fails with "Inappropriate ioctl for device". Preloaded into the
 * program (LD_PRELOAD), this library lets those requests succeed on a pseudo-terminal; every
 * other call goes to the C library unchanged.
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <stdlib.h>
#include <sys/ioctl.h>

static int pty_lines = TIOCM_DTR | TIOCM_RTS;

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, ...);
    va_list args;
    void *arg;
    int result;

    va_start(args, request);
    arg = va_arg(args, void *);
    va_end(args);
    if (!real_ioctl)
        real_ioctl = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    result = real_ioctl(fd, request, arg);
    if (result == -1 && (errno == ENOTTY || errno == EINVAL) && arg != NULL) {
        int *lines = (int *)arg;
        switch (request) {
        case TIOCMGET: *lines = pty_lines; return 0;
        case TIOCMSET: pty_lines = *lines; return 0;
        case TIOCMBIS: pty_lines |= *lines; return 0;
        case TIOCMBIC: pty_lines &= ~*lines; return 0;
        }
    }
    return result;
}
