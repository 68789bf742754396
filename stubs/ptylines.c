/* Stand-in for the modem lines of a serial port, for the scale stand-in's pseudo-terminal:
 * an LD_PRELOAD library. Where the real ioctl fails with ENOTTY, it answers TIOCMGET,
 * TIOCMSET, TIOCMBIS and TIOCMBIC as a port with no lines set; all else passes through.
 * Build: gcc -shared -fPIC -o stubs/ptylines.so stubs/ptylines.c -ldl */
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
    int r = real(fd, request, arg);
    if (r == -1 && errno == ENOTTY) {
        if (request == TIOCMGET) {
            *(int *)arg = 0;
            return 0;
        }
        if (request == TIOCMSET || request == TIOCMBIS || request == TIOCMBIC)
            return 0;
    }
    return r;
}
