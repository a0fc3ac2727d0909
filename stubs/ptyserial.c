/*
 * ptyserial.c - stand-in LD_PRELOAD shim, not part of DalleVo itself.
 * Mono's SerialPort asks the modem lines (TIOCMGET and friends) when it opens a port, and sets
 * speeds outside the termios table through TIOCGSERIAL/TIOCSSERIAL. A pseudo-terminal refuses
 * those with ENOTTY. This shim answers them as done when the real call fails with ENOTTY, and
 * passes every other call on, so DalleVo can talk to the motor stand-in over a socat pty pair.
 * On a pty, flushing the output queue (DiscardOutBuffer before each packet) would drop packets
 * that socat has not yet carried over, where a wire would already have sent them; the shim keeps
 * them, and flushes only input.
 * Build: gcc -shared -fPIC -o ptyserial.so ptyserial.c -ldl
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <string.h>
#include <sys/ioctl.h>
#include <termios.h>
#include <linux/serial.h>

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, ...);
    va_list ap;
    va_start(ap, request);
    void *arg = va_arg(ap, void *);
    va_end(ap);
    if (!real_ioctl)
        real_ioctl = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    int r = real_ioctl(fd, request, arg);
    if (r != -1 || errno != ENOTTY)
        return r;
    switch (request) {
    case TIOCMGET:
        *(int *)arg = 0;
        return 0;
    case TIOCGSERIAL:
        memset(arg, 0, sizeof(struct serial_struct));
        return 0;
    case TIOCMSET: case TIOCMBIS: case TIOCMBIC: case TIOCSSERIAL:
        return 0;
    }
    return r;
}

int tcflush(int fd, int queue)
{
    static int (*real_tcflush)(int, int);
    if (!real_tcflush)
        real_tcflush = (int (*)(int, int))dlsym(RTLD_NEXT, "tcflush");
    if (queue == TCOFLUSH)
        return 0;
    return real_tcflush(fd, queue);
}
