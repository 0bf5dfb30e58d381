/* Stand-in for a serial port's modem lines on a pseudo-terminal, preloaded (LD_PRELOAD) into the
   program run against the PSD device's stand-in. Mono's SerialPort.Open sets DTR and RTS with
   TIOCMGET/TIOCMSET, which a pty refuses with ENOTTY; there it answers as a line with no modem
   signals. Every other call passes through to libc's ioctl. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>

int ioctl(int fd, unsigned long request, ...)
{
    static int (*libc_ioctl)(int, unsigned long, ...);
    va_list args;
    void *arg;
    int rc;

    va_start(args, request);
    arg = va_arg(args, void *);
    va_end(args);
    if (!libc_ioctl)
        libc_ioctl = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    rc = libc_ioctl(fd, request, arg);
    if (rc == -1 && errno == ENOTTY && (request == TIOCMGET || request == TIOCMSET)) {
        if (request == TIOCMGET)
            *(int *)arg = 0;
        rc = 0;
    }
    return rc;
}
