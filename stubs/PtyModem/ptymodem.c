/* Stand-in for the modem-control lines of a serial port on a pseudo-terminal. Not part of the project: the
 * serial stand-in devices (028, 034) sit on pseudo-terminals made by socat, and a pseudo-terminal has no
 * DTR/RTS lines. Mono 6.8 sets DTR when it opens a serial port and takes the kernel's "Inappropriate ioctl"
 * answer for an error (kernels before 5.13 answered "Invalid argument", which newer Mono accepts), so no
 * serial port on a pseudo-terminal opens. Preloaded (LD_PRELOAD=out/libptymodem.so), this library answers
 * the modem-line requests (TIOCMGET, TIOCMSET, TIOCMBIS, TIOCMBIC) on a terminal that lacks the lines: it
 * keeps the lines set on each descriptor and gives them back. Every other request goes to the C library. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <unistd.h>
#include <sys/ioctl.h>

#define MAX_FD 4096
static int lines[MAX_FD];

int ioctl(int fd, unsigned long request, ...)
{
	static int (*real_ioctl)(int, unsigned long, void *);
	va_list ap;
	void *arg;
	int result;
	int *value;

	va_start(ap, request);
	arg = va_arg(ap, void *);
	va_end(ap);
	if (!real_ioctl)
		real_ioctl = (int (*)(int, unsigned long, void *))dlsym(RTLD_NEXT, "ioctl");
	result = real_ioctl(fd, request, arg);
	if (result != -1 || errno != ENOTTY || fd < 0 || fd >= MAX_FD || arg == NULL)
		return result;
	if (request != TIOCMGET && request != TIOCMSET && request != TIOCMBIS && request != TIOCMBIC)
		return result;
	if (!isatty(fd))
	{
		errno = ENOTTY;
		return result;
	}
	value = (int *)arg;
	switch (request)
	{
	case TIOCMGET: *value = lines[fd]; break;
	case TIOCMSET: lines[fd] = *value; break;
	case TIOCMBIS: lines[fd] |= *value; break;
	case TIOCMBIC: lines[fd] &= ~*value; break;
	}
	return 0;
}
