/* Shared header for libmwarstubs.so: stand-ins for the Windows DLLs (gdi32, user32, kernel32,
 * winmm, shell32, comdlg32, stools) that mwar calls through VB Declare, for running the game
 * under Mono on X11. Not the real libraries. Mono's dllmap (mwar.exe.config) routes the DLL
 * names here. All VB Integer arguments are int32; VB strings arrive as char* (Mono: UTF-8). */
#ifndef MWSTUBS_H
#define MWSTUBS_H
#define _GNU_SOURCE
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>
#include <X11/Xlib.h>

#define EXPORT __attribute__((visibility("default")))

/* user32.c: our own X connection (Mono's WinForms keeps a separate one), opened lazily from
 * $DISPLAY; NULL when there is no X server. X errors on it between trap_begin and trap_end
 * are recorded (trap_end returns the error code, 0 if none) instead of ending the process. */
Display *mw_display(void);
void mw_trap_begin(void);
int mw_trap_end(void);

/* gdi32.c: a DC that draws into X window `win` (w x h), for user32's GetDC; and its release. */
int mw_window_dc(int hwnd, unsigned long win, int w, int h, Visual *vis, int depth);
int mw_release_window_dc(int hwnd, int hdc);

/* Monotonic clock in microseconds. */
static inline uint64_t mw_now_us(void)
{
    struct timespec ts;
    clock_gettime(CLOCK_MONOTONIC, &ts);
    return (uint64_t)ts.tv_sec * 1000000u + (uint64_t)ts.tv_nsec / 1000u;
}

/* A Windows-style path as a malloc'd Unix one: every '\' becomes '/'. NULL for NULL. */
static inline char *mw_path(const char *p)
{
    char *s = p ? strdup(p) : NULL;
    for (char *c = s; c && *c; c++)
        if (*c == '\\') *c = '/';
    return s;
}

#endif
