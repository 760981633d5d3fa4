/* Stands in for the modem lines of a real serial port: an LD_PRELOAD shim for Mono on Linux.
   Mono's SerialPort.Open reads and sets the modem lines (TIOCMGET/TIOCMSET), which a
   pseudo-terminal refuses with ENOTTY. On a terminal that refuses them, this answers
   TIOCMGET/TIOCMSET/TIOCMBIS/TIOCMBIC with success, keeps DTR/RTS as set and reports
   CD, DSR and CTS on. Every other call goes to the real ioctl unchanged.
   Built by stubs/serial/SerialEventPump.csproj into stubs/serial/bin/libptyshim.so;
   use: LD_PRELOAD=stubs/serial/bin/libptyshim.so mono program.exe */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <unistd.h>
#include <sys/ioctl.h>

#define LINES_ON (TIOCM_CD | TIOCM_DSR | TIOCM_CTS)

static int bits = LINES_ON;

int ioctl(int fd, unsigned long request, ...)
{
	static int (*real_ioctl)(int, unsigned long, ...);
	va_list ap;
	void *arg;
	int r, *p;

	if (!real_ioctl)
		real_ioctl = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
	va_start(ap, request);
	arg = va_arg(ap, void *);
	va_end(ap);
	r = real_ioctl(fd, request, arg);
	if (r != -1 || errno != ENOTTY || !isatty(fd))
		return r;
	p = arg;
	switch (request) {
	case TIOCMGET: *p = bits; return 0;
	case TIOCMSET: bits = (*p & (TIOCM_DTR | TIOCM_RTS)) | LINES_ON; return 0;
	case TIOCMBIS: bits |= *p & (TIOCM_DTR | TIOCM_RTS); return 0;
	case TIOCMBIC: bits &= ~(*p & (TIOCM_DTR | TIOCM_RTS)); return 0;
	}
	return r;
}
