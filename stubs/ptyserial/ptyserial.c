/* Stand-in for the serial driver of the target module's USB serial adapter: an LD_PRELOAD library
 * that lets Mono's System.IO.Ports.SerialPort open a pseudo-terminal (the socat pty that the
 * target-module stand-in sits behind). A pty has no modem lines and no serial_struct, so the
 * kernel answers ENOTTY/EINVAL to TIOCMGET/TIOCMSET/TIOCMBIS/TIOCMBIC and TIOCGSERIAL/TIOCSSERIAL,
 * and Mono's Open fails with "Inappropriate ioctl for device". Here those calls succeed on a
 * terminal: the modem bits are kept per descriptor (CTS, DSR and CD read as asserted), and the
 * serial_struct reads as a 115200 baud base so custom rates such as 115000 can be set.
 * Every other call goes to the real ioctl.
 * Build: gcc -shared -fPIC -O2 -o libptyserial.so ptyserial.c -ldl
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <string.h>
#include <sys/ioctl.h>
#include <linux/serial.h>
#include <unistd.h>

#define MAX_FD 1024
static int modem_bits[MAX_FD];

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, ...);
    va_list ap;
    void *arg;
    int rc, saved;

    va_start(ap, request);
    arg = va_arg(ap, void *);
    va_end(ap);
    if (!real_ioctl)
        real_ioctl = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");

    rc = real_ioctl(fd, request, arg);
    if (rc == 0 || (errno != ENOTTY && errno != EINVAL) || fd < 0 || fd >= MAX_FD)
        return rc;
    saved = errno;
    if (!isatty(fd)) {
        errno = saved;
        return rc;
    }
    switch (request) {
    case TIOCMGET:
        *(int *)arg = modem_bits[fd] | TIOCM_CTS | TIOCM_DSR | TIOCM_CD;
        return 0;
    case TIOCMSET:
        modem_bits[fd] = *(int *)arg & (TIOCM_DTR | TIOCM_RTS);
        return 0;
    case TIOCMBIS:
        modem_bits[fd] |= *(int *)arg & (TIOCM_DTR | TIOCM_RTS);
        return 0;
    case TIOCMBIC:
        modem_bits[fd] &= ~*(int *)arg;
        return 0;
    case TIOCGSERIAL:
        memset(arg, 0, sizeof(struct serial_struct));
        ((struct serial_struct *)arg)->baud_base = 115200;
        return 0;
    case TIOCSSERIAL:
        return 0;
    }
    errno = saved;
    return rc;
}
