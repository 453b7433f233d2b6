/* Stand-in for the modem lines of a serial port, for tests on pseudo-terminals: an LD_PRELOAD
   shim, not part of the product. Mono's SerialPort.Open reads and sets DTR/RTS (TIOCMGET,
   TIOCMSET, TIOCMBIS, TIOCMBIC), which a pty refuses; where the real ioctl fails with ENOTTY or
   EINVAL, this answers from a stored line mask instead. Every other call goes to libc.
   Built by tests/run.sh: gcc -shared -fPIC -o bin/ptyshim.so ptyshim.c -ldl */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>

static int lines = TIOCM_DSR | TIOCM_CTS | TIOCM_CAR;

int ioctl(int fd, unsigned long request, ...) {
    static int (*real_ioctl)(int, unsigned long, ...);
    va_list args;
    va_start(args, request);
    int *arg = va_arg(args, int *);
    va_end(args);
    if (!real_ioctl) real_ioctl = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    int rc = real_ioctl(fd, request, arg);
    if (rc != -1 || (errno != ENOTTY && errno != EINVAL)) return rc;
    switch (request) {
    case TIOCMGET: *arg = lines; return 0;
    case TIOCMSET: lines = *arg; return 0;
    case TIOCMBIS: lines |= *arg; return 0;
    case TIOCMBIC: lines &= ~*arg; return 0;
    default: return rc;
    }
}
