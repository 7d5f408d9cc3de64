/* LD_PRELOAD helper for the device stand-ins: lets Mono's SerialPort open a pseudo-terminal
 * as it opens a serial port. A pty refuses the modem-line ioctls (TIOCMGET, TIOCMSET,
 * TIOCMBIS, TIOCMBIC) with ENOTTY, so these are answered here as a port with DSR, CTS and
 * CD up. A pty also drops the character size and parity that tcsetattr asks (Linux keeps
 * it at CS8), which glibc's tcsetattr reports as EINVAL and Mono's open as a failure:
 * on a pty that is taken as success, and tcgetattr gives back those bits as they were
 * last set on the descriptor. Every other call, and
 * every other file, goes to the real function. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>
#include <sys/stat.h>
#include <sys/sysmacros.h>
#include <termios.h>
#include <unistd.h>

#define MAXFD 1024
#define KEPT (CSIZE | PARENB | PARODD | CSTOPB)
static tcflag_t kept[MAXFD];
static char set[MAXFD];

static int is_pty(int fd)
{
    struct stat st;
    /* Unix98 pty slaves have major numbers 136 to 143 */
    return fstat(fd, &st) == 0 && S_ISCHR(st.st_mode) && major(st.st_rdev) >= 136 && major(st.st_rdev) <= 143;
}

typedef int (*ioctl_f)(int, unsigned long, ...);
typedef int (*tcset_f)(int, int, const struct termios *);
typedef int (*tcget_f)(int, struct termios *);
typedef int (*close_f)(int);
#define REAL(name, type) static type real_##name; if (!real_##name) real_##name = (type)dlsym(RTLD_NEXT, #name)

int ioctl(int fd, unsigned long req, ...)
{
    static int lines = TIOCM_DTR | TIOCM_RTS;
    va_list ap;
    void *arg;
    REAL(ioctl, ioctl_f);

    va_start(ap, req);
    arg = va_arg(ap, void *);
    va_end(ap);
    if ((req == TIOCMGET || req == TIOCMSET || req == TIOCMBIS || req == TIOCMBIC) && is_pty(fd)) {
        int *v = arg;
        switch (req) {
        case TIOCMGET: *v = lines | TIOCM_DSR | TIOCM_CTS | TIOCM_CD; break;
        case TIOCMSET: lines = *v; break;
        case TIOCMBIS: lines |= *v; break;
        case TIOCMBIC: lines &= ~*v; break;
        }
        return 0;
    }
    return real_ioctl(fd, req, arg);
}

int tcsetattr(int fd, int act, const struct termios *t)
{
    REAL(tcsetattr, tcset_f);
    int r = real_tcsetattr(fd, act, t);
    /* glibc reads the settings back and reports EINVAL when the pty dropped those bits */
    if ((r == 0 || errno == EINVAL) && fd >= 0 && fd < MAXFD && is_pty(fd)) {
        r = 0;
        kept[fd] = t->c_cflag & KEPT;
        set[fd] = 1;
    }
    return r;
}

int tcgetattr(int fd, struct termios *t)
{
    REAL(tcgetattr, tcget_f);
    int r = real_tcgetattr(fd, t);
    if (r == 0 && fd >= 0 && fd < MAXFD && set[fd])
        t->c_cflag = (t->c_cflag & ~KEPT) | kept[fd];
    return r;
}

int close(int fd)
{
    REAL(close, close_f);
    if (fd >= 0 && fd < MAXFD)
        set[fd] = 0;
    return real_close(fd);
}
