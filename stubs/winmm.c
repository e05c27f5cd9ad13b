/* Stand-in for Windows' winmm.dll, for running mwar under Mono on Linux; not the real library.
 * The multimedia timer (timeGetTime and its period calls) on the monotonic clock, and a
 * joystick call that answers as Windows does when no joystick is plugged in. mciSendStringA is
 * declared by the game but never called, so it is not provided. */
#include "mwstubs.h"

enum { TIMERR_NOERROR = 0, TIMERR_NOCANDO = 97, MMSYSERR_INVALPARAM = 11, JOYERR_UNPLUGGED = 167 };

/* Milliseconds, wrapping at 2^32 like Windows'. */
EXPORT unsigned timeGetTime(void)
{
    return (unsigned)(mw_now_us() / 1000);
}

/* The monotonic clock already has better than 1 ms resolution; any period from 1 ms is fine. */
EXPORT unsigned timeBeginPeriod(unsigned period)
{
    return period ? TIMERR_NOERROR : TIMERR_NOCANDO;
}

EXPORT unsigned timeEndPeriod(unsigned period)
{
    return period ? TIMERR_NOERROR : TIMERR_NOCANDO;
}

/* This machine has no joystick: JOYINFOEX (13 int32) is left as it is. */
EXPORT unsigned joyGetPosEx(unsigned id, void *joyinfoex)
{
    (void)id;
    return joyinfoex ? JOYERR_UNPLUGGED : MMSYSERR_INVALPARAM;
}
