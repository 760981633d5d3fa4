/* Stands in for the modem lines of a real serial port: an LD_PRELOAD shim for Mono on Linux.
   Mono's SerialPort.Open reads and sets the modem lines (TIOCMGET/TIOCMSET), which a
   pseudo-terminal refuses with ENOTTY. On a terminal that refuses them, this answers
   TIOCMGET/TIOCMSET/TIOCMBIS/TIOCMBIC with success, keeps DTR/RTS as set and reports
   CD, DSR and CTS on. A pseudo-terminal whose other end has gone (the calls fail with EIO)
   is answered the same way with CD, DSR and CTS off, as a port whose device was unplugged.
   Every other call goes to the real ioctl unchanged.
   It also counts the bytes read from each descriptor, which SerialEventPump asks for through
   ptyshim_read_count(fd): the bytes read plus those waiting tell it whether new bytes came.
   Built by stubs/serial/SerialEventPump.csproj into stubs/serial/bin/libptyshim.so;
   use: LD_PRELOAD=stubs/serial/bin/libptyshim.so mono program.exe */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <stdio.h>
#include <string.h>
#include <unistd.h>
#include <sys/ioctl.h>

#define LINES_ON (TIOCM_CD | TIOCM_DSR | TIOCM_CTS)
#define MAX_FD 4096

static int bits = LINES_ON;
static long long bytes_read[MAX_FD];

/* A descriptor of a pseudo-terminal (one whose other end has gone still reads as /dev/pts/N). */
static int pty(int fd)
{
	char path[64], target[64];
	ssize_t n;

	snprintf(path, sizeof path, "/proc/self/fd/%d", fd);
	n = readlink(path, target, sizeof target - 1);
	return n > 0 && (target[n] = 0, strncmp(target, "/dev/pts/", 9) == 0);
}

int ioctl(int fd, unsigned long request, ...)
{
	static int (*real_ioctl)(int, unsigned long, ...);
	va_list ap;
	void *arg;
	int r, *p, lines, err;

	if (!real_ioctl)
		real_ioctl = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
	va_start(ap, request);
	arg = va_arg(ap, void *);
	va_end(ap);
	r = real_ioctl(fd, request, arg);
	err = errno;
	if (r == -1 && err == ENOTTY && isatty(fd))
		lines = LINES_ON;
	else if (r == -1 && err == EIO && pty(fd))
		lines = 0;
	else
		return errno = err, r;
	p = arg;
	switch (request) {
	case TIOCMGET: *p = (bits & ~LINES_ON) | lines; return 0;
	case TIOCMSET: bits = (*p & (TIOCM_DTR | TIOCM_RTS)) | LINES_ON; return 0;
	case TIOCMBIS: bits |= *p & (TIOCM_DTR | TIOCM_RTS); return 0;
	case TIOCMBIC: bits &= ~(*p & (TIOCM_DTR | TIOCM_RTS)); return 0;
	}
	errno = err;
	return r;
}

ssize_t read(int fd, void *buf, size_t count)
{
	static ssize_t (*real_read)(int, void *, size_t);
	ssize_t r;

	if (!real_read)
		real_read = (ssize_t (*)(int, void *, size_t))dlsym(RTLD_NEXT, "read");
	r = real_read(fd, buf, count);
	if (r > 0 && fd >= 0 && fd < MAX_FD)
		__atomic_add_fetch(&bytes_read[fd], r, __ATOMIC_RELAXED);
	return r;
}

long long ptyshim_read_count(int fd)
{
	return fd >= 0 && fd < MAX_FD ? __atomic_load_n(&bytes_read[fd], __ATOMIC_RELAXED) : 0;
}
