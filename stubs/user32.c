/* Stand-in for Windows' user32.dll, for running mwar under Mono on X11; not the real library.
 * GetDC/ReleaseDC give DCs drawing into X windows (see gdi32.c), GetAsyncKeyState reads the X
 * server's keyboard, GetForegroundWindow names the focused top-level window as Mono's
 * Form.Handle does. Window handles under Mono's X11 driver are X window ids: Control.Handle is
 * the control's client window, a child of its "whole" window; for a Form the whole window is
 * the top-level one (or, under a reparenting window manager, sits inside the manager's frame). */
#include "mwstubs.h"
#include <X11/Xutil.h>
#include <X11/keysym.h>

static Display *dpy;
static int dpy_tried;
static int trap_error;
static XErrorHandler prev_handler;

Display *mw_display(void)
{
    if (!dpy && !dpy_tried) {
        dpy_tried = 1;
        XInitThreads();              /* a no-op once Xlib (>= 1.8, or Mono) has done it */
        dpy = XOpenDisplay(NULL);
    }
    return dpy;
}

/* The handler is process-wide: errors on Mono's own connection go on to its handler. */
static int on_x_error(Display *d, XErrorEvent *e)
{
    if (d == dpy) { if (!trap_error) trap_error = e->error_code; return 0; }
    return prev_handler ? prev_handler(d, e) : 0;
}

void mw_trap_begin(void)
{
    trap_error = 0;
    prev_handler = XSetErrorHandler(on_x_error);
}

int mw_trap_end(void)
{
    if (dpy) XSync(dpy, False);
    XSetErrorHandler(prev_handler);
    return trap_error;
}

/* GetDC(0) is the screen (the root window); otherwise hwnd is an X window id. */
EXPORT int GetDC(int hwnd)
{
    Display *d = mw_display();
    XWindowAttributes a;
    Window w = (Window)(unsigned)hwnd;
    if (!d) return hwnd ? 0 : mw_window_dc(0, 0, 0, 0, NULL, 0);
    if (!hwnd) w = DefaultRootWindow(d);
    mw_trap_begin();
    Status ok = XGetWindowAttributes(d, w, &a);
    if (mw_trap_end() || !ok) return 0;
    return mw_window_dc(hwnd, w, a.width, a.height, a.visual, a.depth);
}

EXPORT int ReleaseDC(int hwnd, int hdc)
{
    return mw_release_window_dc(hwnd, hdc);
}

/* Bit 0x8000 while the key is down. */
EXPORT short GetAsyncKeyState(int vk)
{
    static const struct { int vk; KeySym a, b; } map[] = {
        {8, XK_BackSpace, 0}, {9, XK_Tab, 0}, {13, XK_Return, XK_KP_Enter},
        {16, XK_Shift_L, XK_Shift_R}, {17, XK_Control_L, XK_Control_R}, {18, XK_Alt_L, XK_Alt_R},
        {27, XK_Escape, 0}, {32, XK_space, 0}, {33, XK_Prior, 0}, {34, XK_Next, 0},
        {35, XK_End, 0}, {36, XK_Home, 0}, {37, XK_Left, 0}, {38, XK_Up, 0}, {39, XK_Right, 0},
        {40, XK_Down, 0}, {45, XK_Insert, 0}, {46, XK_Delete, 0}, {160, XK_Shift_L, 0},
        {161, XK_Shift_R, 0}, {162, XK_Control_L, 0}, {163, XK_Control_R, 0}};
    KeySym ks[2] = {0, 0};
    char keys[32];
    Display *d = mw_display();
    if (!d) return 0;
    if ((vk >= 'A' && vk <= 'Z') || (vk >= '0' && vk <= '9')) ks[0] = vk >= 'A' ? XK_a + (vk - 'A') : XK_0 + (vk - '0');
    else if (vk >= 112 && vk <= 135) ks[0] = XK_F1 + (vk - 112);
    else
        for (size_t i = 0; i < sizeof map / sizeof *map; i++)
            if (map[i].vk == vk) { ks[0] = map[i].a; ks[1] = map[i].b; }
    if (!ks[0]) return 0;
    XQueryKeymap(d, keys);       /* a plain query: no protocol error to trap */
    for (int i = 0; i < 2 && ks[i]; i++) {
        KeyCode kc = XKeysymToKeycode(d, ks[i]);
        if (kc && (keys[kc >> 3] >> (kc & 7) & 1)) return (short)0x8000;
    }
    return 0;
}

/* Mono's Form.Handle for top-level X window `top`: the client window, i.e. the first child of
 * the window carrying the client's WM_HINTS (Mono's whole window: `top` itself without a window
 * manager, a window inside the frame with one). Searched breadth first, two levels down. */
static Window form_handle(Display *d, Window top)
{
    Window level[64], next[64], r, p, *kids;
    unsigned nk;
    int n = 1;
    level[0] = top;
    for (int depth = 0; depth < 3 && n; depth++) {
        int m = 0;
        for (int i = 0; i < n; i++) {
            XWMHints *h = XGetWMHints(d, level[i]);
            if (h) {
                Window c = level[i];
                XFree(h);
                if (XQueryTree(d, c, &r, &p, &kids, &nk)) {
                    if (nk) c = kids[0];
                    if (kids) XFree(kids);
                }
                return c;
            }
            if (XQueryTree(d, level[i], &r, &p, &kids, &nk)) {
                for (unsigned k = 0; k < nk && m < 64; k++) next[m++] = kids[k];
                if (kids) XFree(kids);
            }
        }
        memcpy(level, next, sizeof(Window) * m);
        n = m;
    }
    return top;
}

/* The top-level window with the input focus; with focus PointerRoot (as on a bare X server
 * without a window manager) the top-level window under the pointer. A popup (override-redirect,
 * such as a menu's drop-down) is never the foreground window on Windows: it answers the last
 * foreground window. */
EXPORT int GetForegroundWindow(void)
{
    static Window last;
    XWindowAttributes a;
    Display *d = mw_display();
    Window focus, root, r, p, child, *kids, top = 0;
    int rev, rx, ry, wx, wy;
    unsigned mask, nk;
    if (!d) return 0;
    root = DefaultRootWindow(d);
    mw_trap_begin();
    XGetInputFocus(d, &focus, &rev);
    if (focus == PointerRoot) {
        if (XQueryPointer(d, root, &r, &child, &rx, &ry, &wx, &wy, &mask)) top = child;
    } else if (focus != None && focus != root) {
        for (Window w = focus; w && w != root; w = p) {
            top = w;
            if (!XQueryTree(d, w, &r, &p, &kids, &nk)) { top = 0; break; }
            if (kids) XFree(kids);
        }
    }
    if (top && XGetWindowAttributes(d, top, &a) && a.override_redirect) top = last;
    else if (top) top = last = form_handle(d, top);
    if (mw_trap_end()) return 0;
    return (int)top;
}
