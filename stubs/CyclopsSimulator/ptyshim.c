/* Stand-in for a real serial port's modem lines on a pseudo-terminal.
 * Loaded with LD_PRELOAD into the process that opens the simulated instrument's port: Mono's
 * SerialPort.Open reads and sets the modem lines (DTR/RTS), which a pty does not have, so these
 * ioctls fail with ENOTTY and the port never opens. Here TIOCMGET/TIOCMSET/TIOCMBIS/TIOCMBIC
 * succeed on a pty (TIOCMGET reports DSR, CTS and CD up); every other call is passed through.
 * Build: gcc -shared -fPIC -O2 -o libptyshim.so ptyshim.c -ldl */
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
    if (result == -1 && errno == ENOTTY && isatty(fd) &&
        (request == TIOCMGET || request == TIOCMSET || request == TIOCMBIS || request == TIOCMBIC)) {
        if (request == TIOCMGET && arg)
            *(int *)arg = TIOCM_DSR | TIOCM_CTS | TIOCM_CD;
        errno = 0;
        return 0;
    }
    return result;
}
