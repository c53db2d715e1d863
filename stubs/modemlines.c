/* Stand-in for the modem lines of a serial port, for the board stand-in's pseudo-terminal.
 * Mono's SerialPort.Open sets DTR and RTS through TIOCMGET and TIOCMSET, which a pty refuses with
 * ENOTTY. Preloaded with LD_PRELOAD, this answers those two requests where the real ioctl fails
 * so, as a line with no modem signals, and passes everything else on. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real)(int, unsigned long, void *);
    va_list ap;
    va_start(ap, request);
    void *arg = va_arg(ap, void *);
    va_end(ap);
    if (!real)
        real = (int (*)(int, unsigned long, void *))dlsym(RTLD_NEXT, "ioctl");
    int ret = real(fd, request, arg);
    if (ret == -1 && errno == ENOTTY && (request == TIOCMGET || request == TIOCMSET)) {
        if (request == TIOCMGET)
            *(int *)arg = 0;
        return 0;
    }
    return ret;
}
