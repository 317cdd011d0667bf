/*
 * Stand-in for a UART's modem lines, only for talking to a COM port that is a pseudo-terminal.
 * Loaded with LD_PRELOAD=libptyshim.so: the modem-line ioctls that Mono's SerialPort
 * makes (TIOCMGET, TIOCMSET, TIOCMBIS, TIOCMBIC) succeed on a pty, which refuses them; TIOCMGET
 * then reports DSR, CTS and CD as set. Every other call goes to the real ioctl.
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>

int ioctl(int fd, unsigned long request, ...) {
    static int (*real_ioctl)(int, unsigned long, ...);
    if (!real_ioctl) real_ioctl = dlsym(RTLD_NEXT, "ioctl");
    va_list ap;
    va_start(ap, request);
    void *arg = va_arg(ap, void *);
    va_end(ap);
    int rc = real_ioctl(fd, request, arg);
    if (rc != 0 && (errno == ENOTTY || errno == EINVAL) &&
        (request == TIOCMGET || request == TIOCMSET || request == TIOCMBIS || request == TIOCMBIC)) {
        if (request == TIOCMGET) *(int *)arg = TIOCM_DSR | TIOCM_CTS | TIOCM_CD;
        rc = 0;
    }
    return rc;
}
