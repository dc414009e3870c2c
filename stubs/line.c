/* Stand-in for the serial line to the mark reader: loaded with LD_PRELOAD into mono, it lets
 * SerialPort use a pseudo-terminal as COM3. A pty keeps 8 data bits, so glibc's tcsetattr
 * refuses Form1's 7; and a pty has no modem lines, so TIOCMGET fails. Here the first succeeds
 * when the character size is its only complaint, and TIOCMGET answers DSR and CTS while the
 * reader's end of the line is open. Every other call and descriptor passes through untouched.
 * Built with: gcc -shared -fPIC -o line.so line.c -ldl */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <poll.h>
#include <stdarg.h>
#include <sys/ioctl.h>
#include <sys/stat.h>
#include <sys/sysmacros.h>
#include <termios.h>

/* Unix98 pty slaves have the majors 136 to 143. */
static int pty_slave(int fd)
{
    struct stat st;
    return fstat(fd, &st) == 0 && S_ISCHR(st.st_mode)
        && major(st.st_rdev) >= 136 && major(st.st_rdev) <= 143;
}

int tcsetattr(int fd, int action, const struct termios *settings)
{
    static int (*real)(int, int, const struct termios *);
    struct termios eight;
    int result;

    if (!real)
        real = dlsym(RTLD_NEXT, "tcsetattr");
    result = real(fd, action, settings);
    if (result != 0 && errno == EINVAL && pty_slave(fd)) {
        eight = *settings;
        eight.c_cflag = (eight.c_cflag & ~CSIZE) | CS8;
        result = real(fd, action, &eight);
    }
    return result;
}

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real)(int, unsigned long, void *);
    struct pollfd line = { fd, 0, 0 };
    va_list args;
    void *argument;

    va_start(args, request);
    argument = va_arg(args, void *);
    va_end(args);
    if (!real)
        real = dlsym(RTLD_NEXT, "ioctl");
    if (request == TIOCMGET && pty_slave(fd)) {
        /* The reader's end has closed when poll reports POLLHUP. */
        poll(&line, 1, 0);
        *(int *)argument = (line.revents & POLLHUP) ? 0 : TIOCM_DSR | TIOCM_CTS;
        return 0;
    }
    return real(fd, request, argument);
}
