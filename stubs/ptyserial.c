/* Stand-in help for the meter stand-in (see meter): an LD_PRELOAD library that lets Mono's
 * SerialPort open a pseudo terminal. Mono asks the modem lines with TIOCMGET, which a pty answers
 * with ENOTTY; this ioctl answers that question for a terminal with all lines low instead.
 * Build: gcc -shared -fPIC -o stubs/ptyserial.so stubs/ptyserial.c -ldl */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>
#include <unistd.h>

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, void *);
    va_list args;
    va_start(args, request);
    void *arg = va_arg(args, void *);
    va_end(args);
    if (!real_ioctl)
        real_ioctl = (int (*)(int, unsigned long, void *))dlsym(RTLD_NEXT, "ioctl");
    int result = real_ioctl(fd, request, arg);
    if (result == -1 && errno == ENOTTY && request == TIOCMGET && isatty(fd)) {
        *(int *)arg = 0;
        return 0;
    }
    return result;
}
