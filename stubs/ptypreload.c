/* Stand-in for the modem-control lines of a serial port. Mono's SerialPort sets DTR and RTS when
 * it opens a port, and a pseudo-terminal refuses those ioctls with ENOTTY. Preloaded into mono
 * (LD_PRELOAD), this ioctl lets TIOCMGET, TIOCMSET, TIOCMBIS and TIOCMBIC succeed on a
 * pseudo-terminal (TIOCMGET reads no line set) and passes every other call to the real one. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, ...);
    va_list ap;
    va_start(ap, request);
    void *arg = va_arg(ap, void *);
    va_end(ap);
    if (!real_ioctl)
        real_ioctl = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    int result = real_ioctl(fd, request, arg);
    if (result == -1 && errno == ENOTTY &&
        (request == TIOCMGET || request == TIOCMSET || request == TIOCMBIS || request == TIOCMBIC)) {
        if (request == TIOCMGET)
            *(int *)arg = 0;
        return 0;
    }
    return result;
}
