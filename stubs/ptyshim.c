/* Stand-in for the modem-line ioctls of a real serial port, so that Mono's SerialPort can open a
 * pseudo-terminal (the socat link that stubs/fuelomat.py makes).
 * Build: gcc -shared -fPIC -o OUT/libptyshim.so stubs/ptyshim.c -ldl
 * Use:   LD_PRELOAD=OUT/libptyshim.so mono Program.exe
 * On a pty, TIOCMGET and TIOCMSET fail with ENOTTY; here they succeed (TIOCMGET gives no lines set).
 * Every other ioctl passes through unchanged. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>
#include <sys/stat.h>
#include <sys/sysmacros.h>

static int is_pty(int fd)
{
    struct stat st;
    /* Unix98 pty slaves have majors 136 to 143. */
    return fstat(fd, &st) == 0 && S_ISCHR(st.st_mode) &&
           major(st.st_rdev) >= 136 && major(st.st_rdev) <= 143;
}

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, ...);
    va_list ap;
    void *arg;

    va_start(ap, request);
    arg = va_arg(ap, void *);
    va_end(ap);
    if (!real_ioctl)
        real_ioctl = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    if ((request == TIOCMGET || request == TIOCMSET) && is_pty(fd)) {
        if (request == TIOCMGET)
            *(int *)arg = 0;
        return 0;
    }
    return real_ioctl(fd, request, arg);
}
