/* Stand-in for the Windows kernel32 serial calls that src/RSClient.vb declares, done with POSIX
 * termios on Linux. Only these functions, with the parameter types of the Declare lines: handles
 * and the lpErrors and byte-count pointers are 32-bit ints (RSClient passes 0 in the last three).
 * Built by stubs/kernel32.targets into libkernel32.so beside each program that loads RSClient,
 * where Mono finds Lib "kernel32". */
#include <errno.h>
#include <fcntl.h>
#include <stdint.h>
#include <string.h>
#include <sys/ioctl.h>
#include <termios.h>
#include <unistd.h>

typedef struct {
    uint32_t DCBlength, BaudRate, fBitFields;
    uint16_t wReserved, XonLim, XoffLim;
    uint8_t ByteSize, Parity, StopBits, XonChar, XoffChar, ErrorChar, EofChar, EvtChar;
    uint16_t wReserved1;
} DCB;

typedef struct { uint32_t fBitFields, cbInQue, cbOutQue; } COMSTAT;

enum { fBinary = 0x1, fParity = 0x2, fOutxCtsFlow = 0x4, fOutX = 0x100, fInX = 0x200 };
enum { NOPARITY, ODDPARITY, EVENPARITY, MARKPARITY, SPACEPARITY };

static const struct { uint32_t rate; speed_t code; } speeds[] = {
    {50, B50}, {75, B75}, {110, B110}, {134, B134}, {150, B150}, {200, B200}, {300, B300},
    {600, B600}, {1200, B1200}, {1800, B1800}, {2400, B2400}, {4800, B4800}, {9600, B9600},
    {19200, B19200}, {38400, B38400}, {57600, B57600}, {115200, B115200}, {230400, B230400},
    {460800, B460800}, {500000, B500000}, {576000, B576000}, {921600, B921600},
    {1000000, B1000000}, {1152000, B1152000}, {1500000, B1500000}, {2000000, B2000000},
    {2500000, B2500000}, {3000000, B3000000}, {3500000, B3500000}, {4000000, B4000000}};
#define NSPEEDS (sizeof speeds / sizeof speeds[0])

int CreateFileA(const char *name, int access, int share, int security, int disposition,
                int flags, int template_file)
{
    if (strncmp(name, "\\\\.\\", 4) == 0)
        name += 4;
    return open(name, O_RDWR | O_NOCTTY);
}

int CloseHandle(int handle)
{
    return close(handle) == 0;
}

int GetCommState(int handle, DCB *dcb)
{
    struct termios tio;
    if (tcgetattr(handle, &tio) != 0)
        return 0;
    memset(dcb, 0, sizeof *dcb);
    dcb->DCBlength = sizeof *dcb;
    for (size_t i = 0; i < NSPEEDS; i++)
        if (speeds[i].code == cfgetospeed(&tio))
            dcb->BaudRate = speeds[i].rate;
    dcb->fBitFields = fBinary | (tio.c_iflag & INPCK ? fParity : 0)
        | (tio.c_cflag & CRTSCTS ? fOutxCtsFlow : 0)
        | (tio.c_iflag & IXON ? fOutX : 0) | (tio.c_iflag & IXOFF ? fInX : 0);
    switch (tio.c_cflag & CSIZE) {
    case CS5: dcb->ByteSize = 5; break;
    case CS6: dcb->ByteSize = 6; break;
    case CS7: dcb->ByteSize = 7; break;
    default: dcb->ByteSize = 8;
    }
    if (tio.c_cflag & PARENB) {
        if (tio.c_cflag & CMSPAR)
            dcb->Parity = tio.c_cflag & PARODD ? MARKPARITY : SPACEPARITY;
        else
            dcb->Parity = tio.c_cflag & PARODD ? ODDPARITY : EVENPARITY;
    }
    dcb->StopBits = tio.c_cflag & CSTOPB ? 2 : 0;
    dcb->XonChar = tio.c_cc[VSTART];
    dcb->XoffChar = tio.c_cc[VSTOP];
    return 1;
}

int SetCommState(int handle, DCB *dcb)
{
    static const tcflag_t sizes[] = {CS5, CS6, CS7, CS8};
    static const tcflag_t parities[] = {0, PARENB | PARODD, PARENB, PARENB | PARODD | CMSPAR,
                                        PARENB | CMSPAR};
    struct termios tio;
    size_t i = 0;
    while (i < NSPEEDS && speeds[i].rate != dcb->BaudRate)
        i++;
    if (i == NSPEEDS || dcb->ByteSize < 5 || dcb->ByteSize > 8 || dcb->Parity > SPACEPARITY
        || tcgetattr(handle, &tio) != 0)
        return 0;
    cfmakeraw(&tio);
    cfsetspeed(&tio, speeds[i].code);
    tio.c_cflag &= ~(CSIZE | PARENB | PARODD | CMSPAR | CSTOPB | CRTSCTS);
    tio.c_cflag |= CLOCAL | CREAD | sizes[dcb->ByteSize - 5] | parities[dcb->Parity]
        | (dcb->StopBits ? CSTOPB : 0) | (dcb->fBitFields & fOutxCtsFlow ? CRTSCTS : 0);
    tio.c_iflag |= (dcb->fBitFields & fParity ? INPCK : 0) | (dcb->fBitFields & fOutX ? IXON : 0)
        | (dcb->fBitFields & fInX ? IXOFF : 0);
    tio.c_cc[VSTART] = dcb->XonChar;
    tio.c_cc[VSTOP] = dcb->XoffChar;
    tio.c_cc[VMIN] = 1;
    tio.c_cc[VTIME] = 0;
    return tcsetattr(handle, TCSANOW, &tio) == 0;
}

int ClearCommError(int handle, int errors, COMSTAT *stat)
{
    int queued = 0;
    if (ioctl(handle, FIONREAD, &queued) != 0)
        return 0;
    memset(stat, 0, sizeof *stat);
    stat->cbInQue = queued;
    return 1;
}

int GetCommModemStatus(int handle, int *status)
{
    int lines;
    if (ioctl(handle, TIOCMGET, &lines) == 0) {
        *status = (lines & TIOCM_CTS ? 0x10 : 0) | (lines & TIOCM_DSR ? 0x20 : 0)
            | (lines & TIOCM_RNG ? 0x40 : 0) | (lines & TIOCM_CAR ? 0x80 : 0);
        return 1;
    }
    /* A pseudo-terminal has no modem lines (ENOTTY): answer as a null-modem cable wires them,
     * DSR and carrier on while the other end is open. Once that end has hung up, every call on
     * the port fails with EIO: then all lines are off. */
    if (errno != ENOTTY && errno != EIO)
        return 0;
    *status = errno == ENOTTY ? 0x20 | 0x80 : 0;
    return 1;
}

/* Synchronous, as a port opened without FILE_FLAG_OVERLAPPED and with no time-outs set: the
 * call returns once every byte asked for has been read or written. */
int ReadFile(int handle, uint8_t *buffer, int count, int read_count, void *overlapped)
{
    for (int done = 0; done < count;) {
        ssize_t n = read(handle, buffer + done, count - done);
        if (n <= 0 && !(n < 0 && errno == EINTR))
            return 0;
        done += n > 0 ? n : 0;
    }
    return 1;
}

int WriteFile(int handle, const uint8_t *buffer, int count, int written_count, void *overlapped)
{
    for (int done = 0; done < count;) {
        ssize_t n = write(handle, buffer + done, count - done);
        if (n < 0 && errno != EINTR)
            return 0;
        done += n > 0 ? n : 0;
    }
    return 1;
}
