/*
 * A stand-in for a serial device's modem lines, for running LanleRen on a socat pseudo-terminal
 * pair. A pseudo-terminal has no modem lines, so the ioctl calls that read or set DTR and RTS
 * (TIOCMGET, TIOCMSET, TIOCMBIS, TIOCMBIC) fail there, and Mono's SerialPort.Open fails with
 * them. Loaded with LD_PRELOAD, this library passes every ioctl on to the C library; when one of
 * those four fails on a pseudo-terminal, it keeps the line bits itself and succeeds.
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <stdarg.h>
#include <stdio.h>
#include <string.h>
#include <sys/ioctl.h>
#include <unistd.h>

static int m_iModemLines;

static int IsPseudoTerminal(int iFd)
{
    char szLink[64];
    char szTarget[256];
    ssize_t iLength;

    snprintf(szLink, sizeof(szLink), "/proc/self/fd/%d", iFd);
    iLength = readlink(szLink, szTarget, sizeof(szTarget) - 1);
    if (iLength < 0)
        return 0;
    szTarget[iLength] = '\0';
    return strncmp(szTarget, "/dev/pts/", 9) == 0 || strcmp(szTarget, "/dev/ptmx") == 0;
}

int ioctl(int iFd, unsigned long lRequest, ...)
{
    static int (*pRealIoctl)(int, unsigned long, ...);
    va_list objArgs;
    int *piLines;
    int iResult;

    va_start(objArgs, lRequest);
    piLines = va_arg(objArgs, int *);
    va_end(objArgs);

    if (pRealIoctl == NULL)
        pRealIoctl = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    iResult = pRealIoctl(iFd, lRequest, piLines);
    if (iResult != -1 || !IsPseudoTerminal(iFd))
        return iResult;

    switch (lRequest)
    {
    case TIOCMGET:
        *piLines = m_iModemLines;
        break;
    case TIOCMSET:
        m_iModemLines = *piLines;
        break;
    case TIOCMBIS:
        m_iModemLines |= *piLines;
        break;
    case TIOCMBIC:
        m_iModemLines &= ~*piLines;
        break;
    default:
        return iResult;
    }
    return 0;
}
