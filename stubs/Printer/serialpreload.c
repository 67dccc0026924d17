/* Part of the printer stand-in: preloaded into the process that opens the printer's port, so that
 * Mono's SerialPort works on the pseudo-terminal that stands for the port.
 * - The modem-line ioctls, which a pty refuses, are answered.
 * - Mono's ReadExisting asks how many bytes wait, then reads that many after a poll with no time
 *   limit; with none waiting that poll would block until data came. A poll of a terminal found
 *   empty just before returns at once, so reading nothing gives an empty string, as on Windows. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <poll.h>
#include <stdarg.h>
#include <sys/ioctl.h>
#include <unistd.h>

#define MAX_FD 1024
static char found_empty[MAX_FD];

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, void *);
    va_list args;
    va_start(args, request);
    void *argument = va_arg(args, void *);
    va_end(args);
    if (!real_ioctl)
        real_ioctl = (int (*)(int, unsigned long, void *))dlsym(RTLD_NEXT, "ioctl");
    int result = real_ioctl(fd, request, argument);
    if (result != 0 && (request == TIOCMGET || request == TIOCMSET || request == TIOCMBIS || request == TIOCMBIC))
    {
        if (request == TIOCMGET)
            *(int *)argument = TIOCM_DSR | TIOCM_CTS | TIOCM_CAR;
        return 0;
    }
    if (result == 0 && request == FIONREAD && fd >= 0 && fd < MAX_FD && isatty(fd))
        found_empty[fd] = *(int *)argument == 0;
    return result;
}

int poll(struct pollfd *fds, nfds_t nfds, int timeout)
{
    static int (*real_poll)(struct pollfd *, nfds_t, int);
    if (!real_poll)
        real_poll = (int (*)(struct pollfd *, nfds_t, int))dlsym(RTLD_NEXT, "poll");
    if (nfds == 1 && fds[0].fd >= 0 && fds[0].fd < MAX_FD && found_empty[fds[0].fd] && (fds[0].events & POLLIN))
    {
        found_empty[fds[0].fd] = 0;
        fds[0].revents = POLLIN;
        return 1;
    }
    return real_poll(fds, nfds, timeout);
}
