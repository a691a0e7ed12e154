/*
 * Stand-in for a serial port's modem lines, loaded with LD_PRELOAD into the process that opens
 * a pseudo-terminal as its serial port (stubs/SerialDrive). A pty has no RTS/DTR lines, and Mono's
 * SerialPort.Open refuses a port whose TIOCMGET/TIOCMSET/TIOCMBIS/TIOCMBIC fail; on a terminal that
 * refuses them, these calls succeed here (no line set) and every other call is left as it is.
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>
#include <unistd.h>

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, ...);
    va_list ap;
    void *arg;
    int result;

    va_start(ap, request);
    arg = va_arg(ap, void *);
    va_end(ap);
    if (!real_ioctl)
        real_ioctl = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    result = real_ioctl(fd, request, arg);
    if (result < 0 && (errno == ENOTTY || errno == EINVAL) && isatty(fd)
        && (request == TIOCMGET || request == TIOCMSET || request == TIOCMBIS || request == TIOCMBIC)) {
        if (request == TIOCMGET)
            *(int *)arg = 0;
        return 0;
    }
    return result;
}
