/* Stand-in for the serial functions of Windows' kernel32.dll that SComm calls, over termios.
 * Port n is the device (or link) COMn in the folder that SCOMM_PORTS names; a handle is the
 * file descriptor. A pseudo-terminal has no modem lines, so text files beside the port stand
 * for them: COMn.in holds the input lines that are on (CTS DSR RING DCD), COMn.err the pending
 * line errors (BREAK FRAME OVERRUN RXOVER PARITY), and COMn.out is written here with the
 * port's own output lines that are on (DTR RTS BREAK). */
#define _GNU_SOURCE
#include <errno.h>
#include <fcntl.h>
#include <poll.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/ioctl.h>
#include <termios.h>
#include <time.h>
#include <unistd.h>

typedef struct
{
	uint32_t DCBlength, BaudRate, Flags;
	uint16_t wReserved, XonLim, XoffLim;
	uint8_t ByteSize, Parity, StopBits;
	char XonChar, XoffChar, ErrorChar, EofChar, EvtChar;
	uint16_t wReserved1;
} DCB;

typedef struct
{
	uint32_t ReadIntervalTimeout, ReadTotalTimeoutMultiplier, ReadTotalTimeoutConstant;
	uint32_t WriteTotalTimeoutMultiplier, WriteTotalTimeoutConstant;
} COMMTIMEOUTS;

typedef struct
{
	uint32_t Flags, cbInQue, cbOutQue;
} COMSTAT;

#define MAXFD 1024
#define MAXDWORD 0xFFFFFFFFu
#define F_OUTX_CTS_FLOW 0x4
#define F_OUTX 0x100
#define F_INX 0x200
#define F_NULL 0x800

static struct
{
	int used;
	char path[512];
	DCB dcb;
	COMMTIMEOUTS timeouts;
	unsigned lines;
	int in_queue, out_queue, mask;
} ports[MAXFD];

static const char *const out_names[] = { "DTR", "RTS", "BREAK", 0 };
static const char *const in_names[] = { "CTS", "DSR", "RING", "DCD", 0 };
static const unsigned in_bits[] = { 0x10, 0x20, 0x40, 0x80 };
static const char *const err_names[] = { "RXOVER", "OVERRUN", "PARITY", "FRAME", "BREAK", 0 };
static const unsigned err_bits[] = { 1, 2, 4, 8, 0x10 };

static int valid(int fd)
{
	return fd >= 0 && fd < MAXFD && ports[fd].used;
}

/* The bits of the words named in the port's file COMn<ext>; remove takes the file away. */
static unsigned read_words(int fd, const char *ext, const char *const names[], const unsigned bits[], int remove)
{
	char file[600], text[256];
	unsigned result = 0;
	snprintf(file, sizeof file, "%s%s", ports[fd].path, ext);
	FILE *f = fopen(file, "r");
	if (!f)
		return 0;
	size_t n = fread(text, 1, sizeof text - 1, f);
	fclose(f);
	text[n] = 0;
	char *rest;
	for (char *w = strtok_r(text, " \t\r\n,", &rest); w; w = strtok_r(0, " \t\r\n,", &rest))
		for (int i = 0; names[i]; i++)
			if (!strcasecmp(w, names[i]))
				result |= bits[i];
	if (remove)
		unlink(file);
	return result;
}

static void write_lines(int fd)
{
	char file[600];
	snprintf(file, sizeof file, "%s.out", ports[fd].path);
	FILE *f = fopen(file, "w");
	if (!f)
		return;
	for (int i = 0; out_names[i]; i++)
		if (ports[fd].lines & (1u << i))
			fprintf(f, "%s ", out_names[i]);
	fputc('\n', f);
	fclose(f);
}

static speed_t speed_of(uint32_t baud)
{
	static const struct { uint32_t baud; speed_t speed; } speeds[] = {
		{ 110, B110 }, { 300, B300 }, { 600, B600 }, { 1200, B1200 }, { 2400, B2400 },
		{ 4800, B4800 }, { 9600, B9600 }, { 19200, B19200 }, { 38400, B38400 },
		{ 57600, B57600 }, { 115200, B115200 }, { 230400, B230400 }, { 460800, B460800 },
		{ 921600, B921600 } };
	for (size_t i = 0; i < sizeof speeds / sizeof speeds[0]; i++)
		if (speeds[i].baud == baud)
			return speeds[i].speed;
	return B0;
}

static long long now_ms(void)
{
	struct timespec t;
	clock_gettime(CLOCK_MONOTONIC, &t);
	return t.tv_sec * 1000LL + t.tv_nsec / 1000000;
}

/* Waits for the descriptor to be ready before the deadline (-1: none); 0 when it ran out. */
static int wait_for(int fd, short events, long long deadline)
{
	struct pollfd p = { fd, events, 0 };
	int left = deadline < 0 ? -1 : (int)(deadline - now_ms());
	if (deadline >= 0 && left <= 0)
		return 0;
	return poll(&p, 1, left) > 0;
}

static long long deadline_of(uint32_t multiplier, uint32_t constant, int n)
{
	if (multiplier == 0 && constant == 0)
		return -1;
	return now_ms() + (long long)multiplier * n + constant;
}

int SetCommState(int fd, DCB *dcb)
{
	static const tcflag_t sizes[] = { CS5, CS6, CS7, CS8 };
	static const tcflag_t parities[] = { 0, PARENB | PARODD, PARENB, PARENB | CMSPAR | PARODD, PARENB | CMSPAR };
	struct termios t;
	speed_t speed = speed_of(dcb->BaudRate);
	if (!valid(fd) || speed == B0 || dcb->ByteSize < 5 || dcb->ByteSize > 8 || dcb->Parity > 4
		|| dcb->StopBits > 2 || tcgetattr(fd, &t) != 0)
		return 0;
	t.c_cflag &= ~(CSIZE | PARENB | PARODD | CMSPAR | CSTOPB | CRTSCTS);
	t.c_cflag |= sizes[dcb->ByteSize - 5] | parities[dcb->Parity] | (dcb->StopBits ? CSTOPB : 0);
	t.c_cflag |= (dcb->Flags & F_OUTX_CTS_FLOW) ? CRTSCTS : 0;
	t.c_iflag &= ~(IXON | IXOFF);
	t.c_iflag |= ((dcb->Flags & F_OUTX) ? IXON : 0) | ((dcb->Flags & F_INX) ? IXOFF : 0);
	t.c_cc[VSTART] = dcb->XonChar;
	t.c_cc[VSTOP] = dcb->XoffChar;
	cfsetispeed(&t, speed);
	cfsetospeed(&t, speed);
	/* A pseudo-terminal holds only CS8 with no parity, and the C library reports EINVAL when
	 * they differ: the rest is then applied without them. */
	if (tcsetattr(fd, TCSANOW, &t) != 0)
	{
		t.c_cflag = (t.c_cflag & ~(CSIZE | PARENB)) | CS8;
		if (errno != EINVAL || tcsetattr(fd, TCSANOW, &t) != 0)
			return 0;
	}
	ports[fd].dcb = *dcb;
	return 1;
}

int GetCommState(int fd, DCB *dcb)
{
	if (!valid(fd))
		return 0;
	*dcb = ports[fd].dcb;
	return 1;
}

int CreateFile(const char *name, uint32_t access, int share, int security, int disposition, int flags, int template_file)
{
	const char *folder = getenv("SCOMM_PORTS");
	char path[512];
	struct termios t;
	if (!folder || snprintf(path, sizeof path, "%s/%s", folder, name) >= (int)sizeof path)
		return -1;
	int fd = open(path, O_RDWR | O_NOCTTY | O_NONBLOCK);
	if (fd < 0)
		return -1;
	if (fd >= MAXFD || tcgetattr(fd, &t) != 0)
	{
		close(fd);
		return -1;
	}
	cfmakeraw(&t);
	tcsetattr(fd, TCSANOW, &t);
	memset(&ports[fd], 0, sizeof ports[fd]);
	ports[fd].used = 1;
	strcpy(ports[fd].path, path);
	DCB dcb = { sizeof(DCB), 9600, 1, 0, 0, 0, 8, 0, 0, 17, 19, 0, 0, 0, 0 };
	ports[fd].dcb = dcb;
	SetCommState(fd, &dcb);
	write_lines(fd);
	return fd;
}

int SetCommTimeouts(int fd, COMMTIMEOUTS *timeouts)
{
	if (!valid(fd))
		return 0;
	ports[fd].timeouts = *timeouts;
	return 1;
}

int ReadFile(int fd, void *buffer, int size, int *read_count, int overlapped)
{
	unsigned char *bytes = buffer;
	int got = 0;
	if (!valid(fd))
		return 0;
	COMMTIMEOUTS *to = &ports[fd].timeouts;
	/* MAXDWORD interval with no totals: return at once with what is there. */
	int at_once = to->ReadIntervalTimeout == MAXDWORD && to->ReadTotalTimeoutMultiplier == 0 && to->ReadTotalTimeoutConstant == 0;
	long long deadline = at_once ? 0 : deadline_of(to->ReadTotalTimeoutMultiplier, to->ReadTotalTimeoutConstant, size);
	while (got < size)
	{
		ssize_t n = read(fd, bytes + got, size - got);
		if (n > 0)
		{
			if (ports[fd].dcb.Flags & F_NULL)
			{
				ssize_t kept = 0;
				for (ssize_t i = 0; i < n; i++)
					if (bytes[got + i])
						bytes[got + kept++] = bytes[got + i];
				n = kept;
			}
			got += n;
		}
		else if (n < 0 && errno != EAGAIN)
			break;
		else if (!wait_for(fd, POLLIN, deadline))
			break;
	}
	*read_count = got;
	return 1;
}

int WriteFile(int fd, const void *buffer, int size, int *written, int overlapped)
{
	const unsigned char *bytes = buffer;
	int put = 0;
	if (!valid(fd))
		return 0;
	long long deadline = deadline_of(ports[fd].timeouts.WriteTotalTimeoutMultiplier, ports[fd].timeouts.WriteTotalTimeoutConstant, size);
	while (put < size)
	{
		ssize_t n = write(fd, bytes + put, size - put);
		if (n > 0)
			put += n;
		else if (n < 0 && errno != EAGAIN)
			break;
		else if (!wait_for(fd, POLLOUT, deadline))
			break;
	}
	*written = put;
	return put == size;
}

int CloseHandle(int fd)
{
	if (!valid(fd))
		return 0;
	ports[fd].lines = 0;
	write_lines(fd);
	ports[fd].used = 0;
	return close(fd) == 0;
}

/* SETRTS 3, CLRRTS 4, SETDTR 5, CLRDTR 6, SETBREAK 8, CLRBREAK 9. */
int EscapeCommFunction(int fd, int function)
{
	static const struct { int function; unsigned line; int on; } escapes[] = {
		{ 3, 2, 1 }, { 4, 2, 0 }, { 5, 1, 1 }, { 6, 1, 0 }, { 8, 4, 1 }, { 9, 4, 0 } };
	if (!valid(fd))
		return 0;
	for (size_t i = 0; i < sizeof escapes / sizeof escapes[0]; i++)
		if (escapes[i].function == function)
		{
			if (escapes[i].on)
				ports[fd].lines |= escapes[i].line;
			else
				ports[fd].lines &= ~escapes[i].line;
			write_lines(fd);
			return 1;
		}
	return 0;
}

int SetupComm(int fd, int in_queue, int out_queue)
{
	if (!valid(fd))
		return 0;
	ports[fd].in_queue = in_queue;
	ports[fd].out_queue = out_queue;
	return 1;
}

/* PURGE_TXCLEAR 4 and PURGE_RXCLEAR 8 flush the queues; the abort flags have nothing pending. */
int PurgeComm(int fd, int flags)
{
	if (!valid(fd))
		return 0;
	if (flags & 4)
		tcflush(fd, TCOFLUSH);
	if (flags & 8)
		tcflush(fd, TCIFLUSH);
	return 1;
}

int GetCommModemStatus(int fd, uint32_t *status)
{
	if (!valid(fd))
		return 0;
	*status = read_words(fd, ".in", in_names, in_bits, 0);
	return 1;
}

int ClearCommError(int fd, uint32_t *errors, COMSTAT *stat)
{
	int in = 0, out = 0;
	if (!valid(fd))
		return 0;
	*errors = read_words(fd, ".err", err_names, err_bits, 1);
	ioctl(fd, FIONREAD, &in);
	ioctl(fd, TIOCOUTQ, &out);
	stat->Flags = 0;
	stat->cbInQue = in;
	stat->cbOutQue = out;
	return 1;
}

int SetCommMask(int fd, int mask)
{
	if (!valid(fd))
		return 0;
	ports[fd].mask = mask;
	return 1;
}

int Sleep(int milliseconds)
{
	usleep(milliseconds * 1000);
	return 1;
}
