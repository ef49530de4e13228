/*
 * Stand-in for a serial port's modem lines on a pseudo-terminal. Mono's SerialPort sets and reads
 * DTR, RTS, CTS, DSR and CD with the TIOCMGET/TIOCMSET/TIOCMBIS/TIOCMBIC ioctls, which Linux ptys
 * refuse. Loaded with LD_PRELOAD, this keeps the bits set per descriptor wherever the real call
 * fails with ENOTTY or EINVAL on those requests, and reports CTS, DSR and CD on.
 * Build: gcc -shared -fPIC -o modemlines.so modemlines.c -ldl
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>

#define MAX_FDS 4096

static int lines[MAX_FDS];

int ioctl(int fd, unsigned long request, ...)
{
	static int (*real_ioctl)(int, unsigned long, ...);
	va_list ap;
	void *arg;
	int result, *bits;

	va_start(ap, request);
	arg = va_arg(ap, void *);
	va_end(ap);
	if (!real_ioctl)
		real_ioctl = (int (*)(int, unsigned long, ...)) dlsym(RTLD_NEXT, "ioctl");

	result = real_ioctl(fd, request, arg);
	if (result == 0 || (errno != ENOTTY && errno != EINVAL) || fd < 0 || fd >= MAX_FDS)
		return result;

	bits = (int *) arg;
	switch (request) {
	case TIOCMGET:
		*bits = lines[fd] | TIOCM_CTS | TIOCM_DSR | TIOCM_CD;
		break;
	case TIOCMSET:
		lines[fd] = *bits;
		break;
	case TIOCMBIS:
		lines[fd] |= *bits;
		break;
	case TIOCMBIC:
		lines[fd] &= ~*bits;
		break;
	default:
		return result;
	}
	errno = 0;
	return 0;
}
