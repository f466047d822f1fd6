/* Stand-in for Windows CE's Coredll, built as libCoredll.so for SerialPort's Declares on Linux.
 * It is not the real system library: it models ports COM1: to COM8:, joined by null-modem
 * cables in pairs (COM1-COM2, COM3-COM4, COM5-COM6, COM7-COM8), with a receive queue, settings,
 * control lines and error bits for each port. All calls are serialised by one lock. */
#include <pthread.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>

#define PORTS 8
#define CE_RXOVER 0x1
#define CE_RXPARITY 0x4
#define CE_FRAME 0x8
#define PURGE_RXCLEAR 0x8
#define MS_CTS_ON 0x10
#define MS_DSR_ON 0x20
#define MS_RING_ON 0x40
#define MS_RLSD_ON 0x80

/* Laid out as the structures in SerialPort.vb: 28, 20 and 12 bytes. */
typedef struct {
	int32_t DCBlength, BitRate, Bits;
	int16_t wReserved, XonLim, XoffLim;
	uint8_t ByteSize, Parity, StopBits;
	uint8_t XonChar, XoffChar, ErrorChar, EofChar, EvtChar;
	int16_t wReserved1;
} DCB;
typedef struct { int32_t ReadIntervalTimeout, ReadTotalTimeoutMultiplier, ReadTotalTimeoutConstant, WriteTotalTimeoutMultiplier, WriteTotalTimeoutConstant; } COMMTIMEOUTS;
typedef struct { int32_t fBitFields, cbInQue, cbOutQue; } COMSTAT;

typedef struct {
	int handle; /* 0 while closed */
	DCB dcb;
	COMMTIMEOUTS timeouts;
	int rts, dtr, errors;
	uint8_t *queue;
	int queued, size;
} Port;

static Port ports[PORTS];
static int last_handle;
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static pthread_cond_t changed;

__attribute__((constructor)) static void init(void) {
	pthread_condattr_t attr;
	pthread_condattr_init(&attr);
	pthread_condattr_setclock(&attr, CLOCK_MONOTONIC);
	pthread_cond_init(&changed, &attr);
}

static Port *find(int handle) {
	for (int i = 0; i < PORTS; i++)
		if (handle > 0 && ports[i].handle == handle) return &ports[i];
	return NULL;
}

static Port *peer(Port *p) { return &ports[(p - ports) ^ 1]; }

int CreateFile(const uint16_t *name, int access, int share, int security, int disposition, int flags, int template_file) {
	const char expect[] = "COM?:";
	int i, n = -1;
	for (i = 0; name && i < 5; i++) {
		if (expect[i] == '?' && name[i] >= '1' && name[i] <= '0' + PORTS) n = name[i] - '1';
		else if (name[i] != expect[i]) return -1;
	}
	if (n < 0 || name[5] != 0) return -1;
	pthread_mutex_lock(&lock);
	Port *p = &ports[n];
	int handle = -1;
	if (!p->handle) {
		if (!p->queue) { p->size = 4096; p->queue = malloc(p->size); }
		memset(&p->dcb, 0, sizeof p->dcb);
		p->dcb.DCBlength = sizeof p->dcb;
		p->dcb.BitRate = 9600;
		p->dcb.ByteSize = 8;
		memset(&p->timeouts, 0, sizeof p->timeouts);
		p->rts = p->dtr = p->errors = p->queued = 0;
		handle = p->handle = ++last_handle;
	}
	pthread_mutex_unlock(&lock);
	return handle;
}

int CloseHandle(int handle) {
	pthread_mutex_lock(&lock);
	Port *p = find(handle);
	if (p) {
		p->handle = p->rts = p->dtr = p->queued = 0;
		pthread_cond_broadcast(&changed);
	}
	pthread_mutex_unlock(&lock);
	return p != NULL;
}

int WriteFile(int handle, const uint8_t *buffer, int count, int *written, void *overlapped) {
	pthread_mutex_lock(&lock);
	Port *p = find(handle);
	if (p) {
		Port *q = peer(p);
		if (q->handle && count > 0) {
			if (p->dcb.BitRate != q->dcb.BitRate || p->dcb.ByteSize != q->dcb.ByteSize || p->dcb.StopBits != q->dcb.StopBits)
				q->errors |= CE_FRAME;
			else if (p->dcb.Parity != q->dcb.Parity)
				q->errors |= CE_RXPARITY;
			for (int i = 0; i < count; i++) {
				if (q->queued < q->size) q->queue[q->queued++] = buffer[i];
				else q->errors |= CE_RXOVER;
			}
			pthread_cond_broadcast(&changed);
		}
	}
	pthread_mutex_unlock(&lock);
	if (written) *written = p ? count : 0;
	return p != NULL;
}

int ReadFile(int handle, uint8_t *buffer, int count, int *read, void *overlapped) {
	int got = 0;
	struct timespec deadline;
	pthread_mutex_lock(&lock);
	Port *p = find(handle);
	if (p) {
		clock_gettime(CLOCK_MONOTONIC, &deadline);
		long ms = p->timeouts.ReadTotalTimeoutConstant;
		deadline.tv_sec += ms / 1000;
		deadline.tv_nsec += (ms % 1000) * 1000000L;
		if (deadline.tv_nsec >= 1000000000L) { deadline.tv_sec++; deadline.tv_nsec -= 1000000000L; }
		while (p->handle == handle && p->queued < count)
			if (pthread_cond_timedwait(&changed, &lock, &deadline)) break;
		if (p->handle == handle) {
			got = p->queued < count ? p->queued : count;
			memcpy(buffer, p->queue, got);
			memmove(p->queue, p->queue + got, p->queued - got);
			p->queued -= got;
		} else p = NULL;
	}
	pthread_mutex_unlock(&lock);
	if (read) *read = got;
	return p != NULL;
}

int SetupComm(int handle, int in_queue, int out_queue) {
	pthread_mutex_lock(&lock);
	Port *p = find(handle);
	uint8_t *queue = p && in_queue > 0 ? realloc(p->queue, in_queue) : NULL;
	if (queue) {
		p->queue = queue;
		p->size = in_queue;
		if (p->queued > p->size) p->queued = p->size;
	}
	pthread_mutex_unlock(&lock);
	return queue != NULL;
}

int PurgeComm(int handle, int flags) {
	pthread_mutex_lock(&lock);
	Port *p = find(handle);
	if (p && (flags & PURGE_RXCLEAR)) p->queued = 0;
	pthread_mutex_unlock(&lock);
	return p != NULL;
}

int GetCommState(int handle, DCB *dcb) {
	pthread_mutex_lock(&lock);
	Port *p = find(handle);
	if (p) *dcb = p->dcb;
	pthread_mutex_unlock(&lock);
	return p != NULL;
}

int SetCommState(int handle, const DCB *dcb) {
	pthread_mutex_lock(&lock);
	Port *p = find(handle);
	if (p) p->dcb = *dcb;
	pthread_mutex_unlock(&lock);
	return p != NULL;
}

int SetCommTimeouts(int handle, const COMMTIMEOUTS *timeouts) {
	pthread_mutex_lock(&lock);
	Port *p = find(handle);
	if (p) p->timeouts = *timeouts;
	pthread_mutex_unlock(&lock);
	return p != NULL;
}

int EscapeCommFunction(int handle, int function) {
	pthread_mutex_lock(&lock);
	Port *p = find(handle);
	int ok = p && function >= 3 && function <= 6;
	if (ok) {
		if (function <= 4) p->rts = function == 3;
		else p->dtr = function == 5;
	}
	pthread_mutex_unlock(&lock);
	return ok;
}

int GetCommModemStatus(int handle, int *status) {
	pthread_mutex_lock(&lock);
	Port *p = find(handle);
	if (p) {
		Port *q = peer(p);
		/* In toggle mode (both fRtsControl bits) RTS is high only while sending, which takes no time here. */
		*status = (q->rts && (q->dcb.Bits & 0x3000) != 0x3000 ? MS_CTS_ON : 0) | (q->dtr ? MS_DSR_ON | MS_RLSD_ON | MS_RING_ON : 0);
	}
	pthread_mutex_unlock(&lock);
	return p != NULL;
}

int ClearCommError(int handle, int *errors, COMSTAT *stat) {
	pthread_mutex_lock(&lock);
	Port *p = find(handle);
	if (p) {
		if (errors) *errors = p->errors;
		p->errors = 0;
		if (stat) { memset(stat, 0, sizeof *stat); stat->cbInQue = p->queued; }
	}
	pthread_mutex_unlock(&lock);
	return p != NULL;
}
