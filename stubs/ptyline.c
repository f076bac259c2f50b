/* Stand-in for a serial line's modem signals. A pseudo-terminal pair from socat takes the
 * place of the cable here, and a pty has no modem lines, so TIOCMGET and TIOCMSET fail with
 * ENOTTY and Mono's SerialPort.Open gives up. Loaded with LD_PRELOAD, this ioctl hands every
 * call on to the real one and, where those two fail so, answers as a line with no signals. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real)(int, unsigned long, ...);
    va_list ap;
    va_start(ap, request);
    void *arg = va_arg(ap, void *);
    va_end(ap);
    if (!real)
        real = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    int r = real(fd, request, arg);
    if (r == -1 && errno == ENOTTY && (request == TIOCMGET || request == TIOCMSET)) {
        if (request == TIOCMGET)
            *(int *)arg = 0;
        return 0;
    }
    return r;
}
