/* Stand-in for Windows' gdi32.dll, for running mwar under Mono on X11; not the real library.
 * A small renderer: memory DCs with 32-bit bitmaps held here, pens, brushes, stock objects,
 * BitBlt/StretchBlt with ternary raster operations, SetPixel/GetPixel, lines, rectangles,
 * ellipses and polygons by GDI's rules (outline with the pen, inside with the brush, right and
 * bottom edges excluded). A DC from user32's GetDC draws into its X window (XGetImage/XPutImage).
 * Pixels are kept as 0x00RRGGBB; COLORREF arguments are 0x00BBGGRR. */
#include "mwstubs.h"
#include <math.h>
#include <X11/Xutil.h>

/* The high word of a handle tells its kind, as in Windows; the low word indexes objs[]. */
enum { K_DC = 0x01, K_BMP = 0x05, K_BRUSH = 0x10, K_PEN = 0x30 };
enum { PS_NULL = 5, BS_NULL = 1 };
#define MAXOBJ 0x10000

typedef struct {
    int kind, stock, refs;     /* refs: how many DCs have it selected */
    uint32_t color;            /* pen, brush */
    int style, width;          /* pen: PS_*, width; brush: BS_NULL or 0 */
    uint32_t *px; int w, h;    /* bitmap */
    int bmp, pen, brush, cx, cy;          /* DC: selected objects, current position */
    int is_win, hwnd; unsigned long win;  /* window DC */
    int ww, wh, depth; Visual *vis;
} Obj;

static Obj *objs[MAXOBJ];
static int next_slot = 16;     /* slots 1..10 hold the stock objects */

static uint32_t cref2px(int c) { return ((c & 0xff) << 16) | (c & 0xff00) | ((c >> 16) & 0xff); }
static int px2cref(uint32_t p) { return (int)(((p & 0xff) << 16) | (p & 0xff00) | ((p >> 16) & 0xff)); }

static int new_obj(int kind, Obj **out)
{
    for (int n = 0; n < MAXOBJ - 16; n++) {
        int i = next_slot;
        next_slot = next_slot + 1 < MAXOBJ ? next_slot + 1 : 16;
        if (!objs[i]) {
            if (!(objs[i] = calloc(1, sizeof(Obj)))) return 0;
            objs[i]->kind = kind;
            *out = objs[i];
            return kind << 16 | i;
        }
    }
    return 0;
}

static void init_stock(void)
{
    static const struct { int kind; uint32_t cref; int style; } st[9] = {
        {K_BRUSH, 0xffffff, 0}, {K_BRUSH, 0xc0c0c0, 0}, {K_BRUSH, 0x808080, 0},
        {K_BRUSH, 0x404040, 0}, {K_BRUSH, 0, 0}, {K_BRUSH, 0, BS_NULL},
        {K_PEN, 0xffffff, 0}, {K_PEN, 0, 0}, {K_PEN, 0, PS_NULL}};
    static uint32_t default_px;   /* the 1x1 bitmap a new memory DC starts with */
    static Obj stock[10];
    if (objs[1]) return;
    for (int i = 0; i < 9; i++) {
        stock[i] = (Obj){.kind = st[i].kind, .stock = 1, .color = cref2px(st[i].cref),
                         .style = st[i].style, .width = 1};
        objs[i + 1] = &stock[i];
    }
    stock[9] = (Obj){.kind = K_BMP, .stock = 1, .px = &default_px, .w = 1, .h = 1};
    objs[10] = &stock[9];
}

static Obj *get(int h, int kind)
{
    init_stock();
    unsigned i = (unsigned)h & 0xffff;
    Obj *o = objs[i];
    return o && ((unsigned)h >> 16) == (unsigned)kind && o->kind == kind ? o : NULL;
}

#define DEFAULT_BMP (K_BMP << 16 | 10)
#define STOCK(i, kind) ((kind) << 16 | ((i) + 1))

static int new_dc(Obj **out)
{
    int h = new_obj(K_DC, out);
    if (h) {
        Obj *d = *out;
        d->bmp = DEFAULT_BMP; d->pen = STOCK(7, K_PEN); d->brush = STOCK(0, K_BRUSH);
        get(d->bmp, K_BMP)->refs++; get(d->pen, K_PEN)->refs++; get(d->brush, K_BRUSH)->refs++;
    }
    return h;
}

int mw_window_dc(int hwnd, unsigned long win, int w, int h, Visual *vis, int depth)
{
    Obj *d;
    int hdc = new_dc(&d);
    if (hdc) {
        get(d->bmp, K_BMP)->refs--;
        d->bmp = 0; d->is_win = 1; d->hwnd = hwnd; d->win = win;
        d->ww = w; d->wh = h; d->vis = vis; d->depth = depth;
    }
    return hdc;
}

int mw_release_window_dc(int hwnd, int hdc)
{
    Obj *d = get(hdc, K_DC);
    if (!d || !d->is_win || d->hwnd != hwnd) return 0;
    get(d->pen, K_PEN)->refs--;
    get(d->brush, K_BRUSH)->refs--;
    free(d);
    objs[hdc & 0xffff] = NULL;
    return 1;
}

/* ---- surfaces: the pixels a drawing call works on ---- */

typedef struct { uint32_t *px; int x0, y0, w, h; Obj *dc; } Surf;

static void dc_bounds(Obj *d, int *w, int *h)
{
    if (d->is_win) { *w = d->ww; *h = d->wh; return; }
    Obj *b = get(d->bmp, K_BMP);
    *w = b->w; *h = b->h;
}

static int mask_shift(unsigned long m) { int s = 0; while (m && !(m & 1)) { m >>= 1; s++; } return s; }
/* Whether an XImage holds pixels exactly as we do: 32-bit 0x00RRGGBB in host byte order. */
static int plain_rgb(Visual *v, XImage *im)
{
    int host = __BYTE_ORDER__ == __ORDER_LITTLE_ENDIAN__ ? LSBFirst : MSBFirst;
    return im->bits_per_pixel == 32 && im->byte_order == host && v->red_mask == 0xff0000 &&
           v->green_mask == 0xff00 && v->blue_mask == 0xff;
}
static uint32_t from_xpixel(Visual *v, unsigned long p)
{
    unsigned long m[3] = {v->red_mask, v->green_mask, v->blue_mask};
    uint32_t out = 0;
    for (int i = 0; i < 3; i++) {
        unsigned long f = m[i] >> mask_shift(m[i]);
        unsigned long c = f ? ((p & m[i]) >> mask_shift(m[i])) * 255 / f : 0;
        out |= (uint32_t)c << (16 - 8 * i);
    }
    return out;
}
static unsigned long to_xpixel(Visual *v, uint32_t p)
{
    unsigned long m[3] = {v->red_mask, v->green_mask, v->blue_mask}, out = 0;
    for (int i = 0; i < 3; i++) {
        unsigned long f = m[i] >> mask_shift(m[i]), c = (p >> (16 - 8 * i)) & 0xff;
        out |= (c * f / 255) << mask_shift(m[i]) & m[i];
    }
    return out;
}

/* The pixels of rectangle [l,r)x[t,b) of the DC, clipped to it; 0 when nothing is visible.
 * A memory DC gives its whole bitmap; a window DC a copy of that area (read from the window
 * when need_read), which surf_end puts back. */
static int surf_begin(Obj *d, long l, long t, long r, long b, int need_read, Surf *s)
{
    int w, h;
    dc_bounds(d, &w, &h);
    if (!d->is_win) {
        Obj *bm = get(d->bmp, K_BMP);
        *s = (Surf){bm->px, 0, 0, bm->w, bm->h, NULL};
        return 1;
    }
    if (l < 0) l = 0;
    if (t < 0) t = 0;
    if (r > w) r = w;
    if (b > h) b = h;
    Display *dpy = mw_display();
    if (!dpy || l >= r || t >= b) return 0;
    *s = (Surf){calloc((size_t)(r - l) * (b - t), 4), (int)l, (int)t, (int)(r - l), (int)(b - t), d};
    if (!s->px) return 0;
    if (need_read) {
        mw_trap_begin();
        XImage *im = XGetImage(dpy, d->win, s->x0, s->y0, s->w, s->h, AllPlanes, ZPixmap);
        mw_trap_end();
        if (im) {
            for (int y = 0; y < s->h; y++)
                for (int x = 0; x < s->w; x++)
                    s->px[y * s->w + x] = plain_rgb(d->vis, im)
                        ? ((uint32_t *)(im->data + y * im->bytes_per_line))[x] & 0xffffff
                        : from_xpixel(d->vis, XGetPixel(im, x, y));
            XDestroyImage(im);
        }
    }
    return 1;
}

static void surf_end(Surf *s)
{
    Display *dpy = mw_display();
    if (!s->dc) return;
    Obj *d = s->dc;
    XImage *im = XCreateImage(dpy, d->vis, d->depth, ZPixmap, 0, NULL, s->w, s->h, 32, 0);
    if (im) {
        if (plain_rgb(d->vis, im) && im->bytes_per_line == s->w * 4) {
            im->data = (char *)s->px;
        } else {
            im->data = malloc((size_t)im->bytes_per_line * s->h);
            for (int y = 0; im->data && y < s->h; y++)
                for (int x = 0; x < s->w; x++)
                    XPutPixel(im, x, y, to_xpixel(d->vis, s->px[y * s->w + x]));
        }
        if (im->data) {
            mw_trap_begin();
            GC gc = XCreateGC(dpy, d->win, 0, NULL);
            XPutImage(dpy, d->win, gc, im, 0, 0, s->x0, s->y0, s->w, s->h);
            XFreeGC(dpy, gc);
            mw_trap_end();          /* syncs, which also flushes the drawing */
        }
        if (im->data == (char *)s->px) im->data = NULL;
        XDestroyImage(im);
    }
    free(s->px);
}

static inline void put(Surf *s, long x, long y, uint32_t c)
{
    x -= s->x0; y -= s->y0;
    if (x >= 0 && x < s->w && y >= 0 && y < s->h) s->px[y * s->w + x] = c;
}

/* Fill row y from x0 to x1 inclusive. */
static void span(Surf *s, long y, long x0, long x1, uint32_t c)
{
    y -= s->y0; x0 -= s->x0; x1 -= s->x0;
    if (y < 0 || y >= s->h) return;
    if (x0 < 0) x0 = 0;
    if (x1 >= s->w) x1 = s->w - 1;
    for (long x = x0; x <= x1; x++) s->px[y * s->w + x] = c;
}

/* ---- pens and lines ---- */

static int pen_margin(Obj *pen) { return pen->width / 2 + 1; }

static void pen_dot(Surf *s, Obj *pen, long x, long y)
{
    if (pen->width <= 1) { put(s, x, y, pen->color); return; }
    int r = pen->width / 2;
    for (int dy = -r; dy <= r; dy++)
        for (int dx = -r; dx <= r; dx++)
            if (4 * (dx * dx + dy * dy) <= pen->width * pen->width) put(s, x + dx, y + dy, pen->color);
}

/* Whether step i of a line is drawn with the pen's dash style (cosmetic patterns). */
static int pen_on(Obj *pen, int64_t i)
{
    static const int pat[5][7] = {{0}, {18, 6}, {3, 3}, {9, 6, 3, 6}, {9, 3, 3, 3, 3, 3}};
    if (pen->style < 1 || pen->style > 4 || pen->width > 1) return 1;
    const int *p = pat[pen->style];
    int total = 0, k = 0;
    for (int j = 0; p[j]; j++) total += p[j];
    i %= total;
    while (i >= p[k]) i -= p[k++];
    return !(k & 1);
}

/* A line from (x0,y0) to (x1,y1), the end point excluded, only the steps near the surface. */
static void seg(Surf *s, Obj *pen, long x0, long y0, long x1, long y1)
{
    if (pen->style == PS_NULL) return;
    int64_t dx = (int64_t)x1 - x0, dy = (int64_t)y1 - y0;
    int64_t ax = dx < 0 ? -dx : dx, ay = dy < 0 ? -dy : dy, n = ax > ay ? ax : ay;
    int m = pen_margin(pen);
    if (!n) return;
    int xmaj = ax >= ay;
    int64_t a0 = xmaj ? x0 : y0, sa = (xmaj ? dx : dy) < 0 ? -1 : 1;
    int64_t lo = (xmaj ? s->x0 : s->y0) - m, hi = (xmaj ? s->x0 + s->w : s->y0 + s->h) + m;
    int64_t i0 = 0, i1 = n;   /* steps i with lo <= a0 + i*sa < hi */
    if (sa > 0) { if (lo - a0 > i0) i0 = lo - a0; if (hi - a0 < i1) i1 = hi - a0; }
    else { if (a0 - hi + 1 > i0) i0 = a0 - hi + 1; if (a0 - lo + 1 < i1) i1 = a0 - lo + 1; }
    int64_t bmin = xmaj ? ay : ax, sb = (xmaj ? dy : dx) < 0 ? -1 : 1, b0 = xmaj ? y0 : x0;
    for (int64_t i = i0; i < i1; i++) {
        int64_t a = a0 + i * sa, b = b0 + sb * ((2 * i * bmin + n) / (2 * n));
        if (pen_on(pen, i)) pen_dot(s, pen, xmaj ? a : b, xmaj ? b : a);
    }
}

/* ---- object calls ---- */

EXPORT int CreateCompatibleDC(int hdc)
{
    Obj *d;
    if (hdc && !get(hdc, K_DC)) return 0;
    return new_dc(&d);
}

EXPORT int CreateCompatibleBitmap(int hdc, int w, int h)
{
    Obj *b;
    if (!get(hdc, K_DC) || w < 0 || h < 0) return 0;
    if (!w || !h) return DEFAULT_BMP;               /* GDI gives its 1x1 bitmap */
    if ((int64_t)w * h > (1 << 26)) return 0;
    int hb = new_obj(K_BMP, &b);
    if (!hb) return 0;
    if (!(b->px = calloc((size_t)w * h, 4))) { free(b); objs[hb & 0xffff] = NULL; return 0; }
    b->w = w; b->h = h;                             /* cleared to black */
    return hb;
}

EXPORT int CreatePen(int style, int width, int color)
{
    Obj *p;
    if (style < 0 || style > 6) return 0;
    int h = new_obj(K_PEN, &p);
    if (h) { p->style = style; p->width = width < 1 ? 1 : width; p->color = cref2px(color); }
    return h;
}

EXPORT int CreateSolidBrush(int color)
{
    Obj *b;
    int h = new_obj(K_BRUSH, &b);
    if (h) b->color = cref2px(color);
    return h;
}

EXPORT int GetStockObject(int i)
{
    init_stock();
    if (i < 0 || i > 8) return 0;
    return STOCK(i, i <= 5 ? K_BRUSH : K_PEN);
}

/* Selects a bitmap, pen or brush into a DC and gives back the one of that kind it replaces. */
EXPORT int SelectObject(int hdc, int h)
{
    Obj *d = get(hdc, K_DC);
    int kind = (int)((unsigned)h >> 16), *slot;
    Obj *o = d ? get(h, kind) : NULL;
    if (!o) return 0;
    if (kind == K_BMP) {
        if (d->is_win || (o->refs && !o->stock && d->bmp != h)) return 0;  /* one DC at a time */
        slot = &d->bmp;
    } else if (kind == K_PEN) slot = &d->pen;
    else if (kind == K_BRUSH) slot = &d->brush;
    else return 0;
    int old = *slot;
    if (old) get(old, kind)->refs--;
    o->refs++;
    *slot = h;
    return old;
}

/* Deletes a pen, brush or bitmap; stock objects stay, objects still selected are not deleted. */
EXPORT int DeleteObject(int h)
{
    int kind = (int)((unsigned)h >> 16);
    Obj *o = kind == K_DC ? NULL : get(h, kind);
    if (!o) return 0;
    if (o->stock) return 1;
    if (o->refs) return 0;
    free(o->px);
    free(o);
    objs[h & 0xffff] = NULL;
    return 1;
}

/* ---- pixels and blits ---- */

EXPORT int SetPixel(int hdc, int x, int y, int color)
{
    Obj *d = get(hdc, K_DC);
    Surf s;
    int w, h;
    if (!d) return -1;
    dc_bounds(d, &w, &h);
    if (x < 0 || y < 0 || x >= w || y >= h || !surf_begin(d, x, y, x + 1L, y + 1L, 0, &s)) return -1;
    put(&s, x, y, cref2px(color));
    surf_end(&s);
    return color & 0xffffff;
}

EXPORT int GetPixel(int hdc, int x, int y)
{
    Obj *d = get(hdc, K_DC);
    Surf s;
    int w, h, c;
    if (!d) return -1;
    dc_bounds(d, &w, &h);
    if (x < 0 || y < 0 || x >= w || y >= h || !surf_begin(d, x, y, x + 1L, y + 1L, 1, &s))
        return -1;                                   /* CLR_INVALID */
    c = px2cref(s.px[(y - s.y0) * s.w + (x - s.x0)]);
    if (s.dc) { s.dc = NULL; free(s.px); }           /* nothing to put back */
    return c;
}

/* Ternary raster operation `code` (bits of dwRop 16..23) on pattern, source and destination. */
static inline uint32_t rop3(unsigned code, uint32_t p, uint32_t s, uint32_t d)
{
    switch (code) {
    case 0xcc: return s;
    case 0x88: return s & d;
    case 0xee: return s | d;
    case 0x66: return s ^ d;
    case 0x33: return ~s & 0xffffff;
    case 0x00: return 0;
    case 0xff: return 0xffffff;
    }
    uint32_t r = 0;
    for (int i = 0; i < 8; i++)
        if (code >> i & 1) r |= (i & 4 ? p : ~p) & (i & 2 ? s : ~s) & (i & 1 ? d : ~d);
    return r & 0xffffff;
}

static int64_t ceil_div(int64_t a, int64_t b) { return a >= 0 ? (a + b - 1) / b : -(-a / b); }

/* Source pixels [*k0, *k1) (absolute, clipped to [0, lim)) for destination step i of extent n
 * taken from extent sn at s0. Enlarging samples at the pixel centre; shrinking gives each
 * destination pixel the source pixels landing on it, which GDI's default stretch mode
 * (BLACKONWHITE) ANDs together. Returns whether any lie inside. */
static int src_range(int64_t i, int64_t n, int64_t s0, int64_t sn, int mirror, int lim,
                     int64_t *k0, int64_t *k1)
{
    int64_t a, b;
    if (n >= sn) { a = (int64_t)((__int128)(2 * i + 1) * sn / (2 * n)); b = a + 1; }
    else {
        a = ceil_div(2 * sn * i - n, 2 * n);
        b = ceil_div(2 * sn * (i + 1) - n, 2 * n);
        if (a < 0) a = 0;
        if (b > sn) b = sn;
    }
    if (mirror) { int64_t t = sn - b; b = sn - a; a = t; }
    *k0 = s0 + a < 0 ? 0 : s0 + a;
    *k1 = s0 + b > lim ? lim : s0 + b;
    return *k0 < *k1;
}

static int blit(int hd, int x, int y, int w, int h, int hs, int sx, int sy, int sw, int sh, int rop)
{
    Obj *d = get(hd, K_DC), *sd = NULL, *sb = NULL;
    unsigned code = ((unsigned)rop >> 16) & 0xff;
    int use_s = ((code >> 2) ^ code) & 0x33, use_d = ((code >> 1) ^ code) & 0x55;
    int mx = 0, my = 0, dw, dh;
    int64_t k0, k1;
    if (!d) return 0;
    if (use_s) {
        if (!(sd = get(hs, K_DC)) || sd->is_win) return 0;
        sb = get(sd->bmp, K_BMP);
    } else { sw = w; sh = h; }
    /* A negative extent spans [x+w, x); differing signs mirror the picture. */
    int64_t X = x, Y = y, W = w, H = h, SX = sx, SY = sy, SW = sw, SH = sh;
    if (W < 0) { X += W; W = -W; mx ^= 1; }
    if (SW < 0) { SX += SW; SW = -SW; mx ^= 1; }
    if (H < 0) { Y += H; H = -H; my ^= 1; }
    if (SH < 0) { SY += SH; SH = -SH; my ^= 1; }
    if (!W || !H || !SW || !SH) return 1;
    /* Clip to the destination, then to the steps whose source lies inside the source bitmap
     * (a contiguous run, as the step map is monotonic). */
    dc_bounds(d, &dw, &dh);
    int64_t c0 = X > 0 ? X : 0, c1 = X + W < dw ? X + W : dw;
    int64_t r0 = Y > 0 ? Y : 0, r1 = Y + H < dh ? Y + H : dh;
    int sw_lim = sb ? sb->w : 1, sh_lim = sb ? sb->h : 1;
    while (sb && c0 < c1 && !src_range(c0 - X, W, SX, SW, mx, sw_lim, &k0, &k1)) c0++;
    while (sb && c0 < c1 && !src_range(c1 - 1 - X, W, SX, SW, mx, sw_lim, &k0, &k1)) c1--;
    while (sb && r0 < r1 && !src_range(r0 - Y, H, SY, SH, my, sh_lim, &k0, &k1)) r0++;
    while (sb && r0 < r1 && !src_range(r1 - 1 - Y, H, SY, SH, my, sh_lim, &k0, &k1)) r1--;
    if (c0 >= c1 || r0 >= r1) return 1;
    Surf s;
    if (!surf_begin(d, c0, r0, c1, r1, use_d, &s)) return 1;
    int ncol = (int)(c1 - c0), top = 0;
    int *ca = malloc(sizeof(int) * 2 * ncol), *cb = ca + ncol;
    uint32_t *acc = malloc(sizeof(uint32_t) * ncol), *copy = NULL;
    const uint32_t *src = sb ? sb->px : NULL;   /* source row r is at src + (r - top) * sw_lim */
    if (!ca || !acc) { free(ca); free(acc); surf_end(&s); return 0; }
    for (int i = 0; i < ncol; i++) {
        src_range(c0 + i - X, W, SX, SW, mx, sw_lim, &k0, &k1);
        ca[i] = (int)k0; cb[i] = (int)k1;
    }
    if (sb && sb->px == s.px) {   /* same bitmap: read from a copy of the source rows */
        int64_t a0, a1, b0, b1;
        src_range(r0 - Y, H, SY, SH, my, sh_lim, &a0, &a1);
        src_range(r1 - 1 - Y, H, SY, SH, my, sh_lim, &b0, &b1);
        int64_t lo = a0 < b0 ? a0 : b0, hi = a1 > b1 ? a1 : b1;
        if (!(copy = malloc((size_t)((hi - lo) * sw_lim * 4)))) { free(ca); free(acc); surf_end(&s); return 0; }
        memcpy(copy, sb->px + lo * sw_lim, (size_t)((hi - lo) * sw_lim * 4));
        src = copy;
        top = (int)lo;
    }
    Obj *br = get(d->brush, K_BRUSH);
    uint32_t pat = br->style == BS_NULL ? 0 : br->color;
    for (int64_t yy = r0; yy < r1; yy++) {
        uint32_t *out = s.px + (yy - s.y0) * s.w + (c0 - s.x0);
        for (int i = 0; i < ncol; i++) acc[i] = sb ? 0xffffff : 0;
        if (sb) {
            src_range(yy - Y, H, SY, SH, my, sh_lim, &k0, &k1);
            for (int64_t r = k0; r < k1; r++) {
                const uint32_t *in = src + (r - top) * sw_lim;
                for (int i = 0; i < ncol; i++)
                    for (int k = ca[i]; k < cb[i]; k++) acc[i] &= in[k];
            }
        }
        for (int i = 0; i < ncol; i++) out[i] = rop3(code, pat, acc[i], out[i]);
    }
    free(ca);
    free(acc);
    free(copy);
    surf_end(&s);
    return 1;
}

EXPORT int BitBlt(int hdc, int x, int y, int w, int h, int hsrc, int sx, int sy, int rop)
{
    return blit(hdc, x, y, w, h, hsrc, sx, sy, w, h, rop);
}

EXPORT int StretchBlt(int hdc, int x, int y, int w, int h, int hsrc, int sx, int sy, int sw, int sh,
                      int rop)
{
    return blit(hdc, x, y, w, h, hsrc, sx, sy, sw, sh, rop);
}

/* ---- lines and shapes ---- */

/* lpPoint arrives as a VB Integer (0 from the game), so it cannot be a 64-bit pointer: ignored. */
EXPORT int MoveToEx(int hdc, int x, int y, int lpPoint)
{
    Obj *d = get(hdc, K_DC);
    (void)lpPoint;
    if (!d) return 0;
    d->cx = x; d->cy = y;
    return 1;
}

EXPORT int LineTo(int hdc, int x, int y)
{
    Obj *d = get(hdc, K_DC);
    Surf s;
    if (!d) return 0;
    Obj *pen = get(d->pen, K_PEN);
    int m = pen_margin(pen);
    long l = d->cx < x ? d->cx : x, r = d->cx < x ? x : d->cx;
    long t = d->cy < y ? d->cy : y, b = d->cy < y ? y : d->cy;
    if (surf_begin(d, l - m, t - m, r + m + 1, b + m + 1, 1, &s)) {
        seg(&s, pen, d->cx, d->cy, x, y);
        surf_end(&s);
    }
    d->cx = x; d->cy = y;
    return 1;
}

EXPORT int Rectangle(int hdc, int l, int t, int r, int b)
{
    Obj *d = get(hdc, K_DC);
    Surf s;
    if (!d) return 0;
    Obj *pen = get(d->pen, K_PEN), *br = get(d->brush, K_BRUSH);
    long L = l < r ? l : r, R = l < r ? r : l, T = t < b ? t : b, B = t < b ? b : t;
    int m = pen_margin(pen), nopen = pen->style == PS_NULL;
    if (nopen) { R--; B--; }                  /* without a pen GDI's rectangle is 1 px smaller */
    if (R <= L || B <= T) return 1;
    if (!surf_begin(d, L - m, T - m, R + m, B + m, 1, &s)) return 1;
    if (br->style != BS_NULL) {
        long e = nopen ? 0 : 1, y0 = T + e, y1 = B - e;
        if (y0 < s.y0) y0 = s.y0;
        if (y1 > s.y0 + s.h) y1 = s.y0 + s.h;
        for (long y = y0; y < y1; y++) span(&s, y, L + e, R - 1 - e, br->color);
    }
    if (!nopen) {
        seg(&s, pen, L, T, R - 1, T);
        seg(&s, pen, R - 1, T, R - 1, B - 1);
        seg(&s, pen, R - 1, B - 1, L, B - 1);
        seg(&s, pen, L, B - 1, L, T);
        if (R - L == 1 && B - T == 1) pen_dot(&s, pen, L, T);
    }
    surf_end(&s);
    return 1;
}

/* Span [*xl,*xr] of row y of the ellipse in box [l,r)x[t,b); 0 for rows outside it. */
static int ell_span(long l, long t, long r, long b, long y, long *xl, long *xr)
{
    if (y < t || y >= b) return 0;
    double cx = (l + r - 1) / 2.0, cy = (t + b - 1) / 2.0;
    double ra = (r - l) / 2.0, rb = (b - t) / 2.0, v = (y - cy) / rb;
    double half = ra * sqrt(v * v < 1 ? 1 - v * v : 0);
    *xl = (long)ceil(cx - half - 1e-9);
    *xr = (long)floor(cx + half + 1e-9);
    if (*xl > *xr) { *xl = (long)floor(cx); *xr = (long)ceil(cx); }
    return 1;
}

EXPORT int Ellipse(int hdc, int l, int t, int r, int b)
{
    Obj *d = get(hdc, K_DC);
    Surf s;
    if (!d) return 0;
    Obj *pen = get(d->pen, K_PEN), *br = get(d->brush, K_BRUSH);
    long L = l < r ? l : r, R = l < r ? r : l, T = t < b ? t : b, B = t < b ? b : t;
    int m = pen_margin(pen), nopen = pen->style == PS_NULL;
    if (nopen) { R--; B--; }
    if (R <= L || B <= T) return 1;
    if (!surf_begin(d, L - m, T - m, R + m, B + m, 1, &s)) return 1;
    long y0 = T > s.y0 - m ? T : s.y0 - m, y1 = B < s.y0 + s.h + m ? B : s.y0 + s.h + m;
    for (long y = y0; y < y1; y++) {
        long xl, xr, al, ar, bl, br2, il, ir;
        ell_span(L, T, R, B, y, &xl, &xr);
        /* Interior: inside this row's span and the rows above and below; the rest is outline. */
        int ha = ell_span(L, T, R, B, y - 1, &al, &ar), hb = ell_span(L, T, R, B, y + 1, &bl, &br2);
        il = xl + 1; ir = xr - 1;
        if (!ha || !hb) { il = xr + 1; ir = xr; }
        else {
            if (al > il) il = al;
            if (bl > il) il = bl;
            if (ar < ir) ir = ar;
            if (br2 < ir) ir = br2;
        }
        if (nopen) { if (br->style != BS_NULL) span(&s, y, xl, xr, br->color); continue; }
        if (br->style != BS_NULL && il <= ir) span(&s, y, il, ir, br->color);
        if (il > ir) { il = xr + 1; ir = xr; }
        long sx0 = s.x0 - m, sx1 = s.x0 + s.w + m;     /* only outline pixels near the surface */
        for (long x = xl > sx0 ? xl : sx0; x < il && x < sx1; x++) pen_dot(&s, pen, x, y);
        for (long x = ir + 1 > sx0 ? ir + 1 : sx0; x <= xr && x < sx1; x++) pen_dot(&s, pen, x, y);
    }
    surf_end(&s);
    return 1;
}

typedef struct { int32_t x, y; } POINTAPI;

static int bbox(const POINTAPI *p, int n, long *l, long *t, long *r, long *b)
{
    if (!p || n < 2) return 0;
    *l = *r = p[0].x; *t = *b = p[0].y;
    for (int i = 1; i < n; i++) {
        if (p[i].x < *l) *l = p[i].x;
        if (p[i].x > *r) *r = p[i].x;
        if (p[i].y < *t) *t = p[i].y;
        if (p[i].y > *b) *b = p[i].y;
    }
    return 1;
}

static int cmp_double(const void *a, const void *b)
{
    double x = *(const double *)a, y = *(const double *)b;
    return x < y ? -1 : x > y;
}

/* Polygon: filled with the brush by the alternate (even-odd) rule, sampling the integer points
 * (where GDI's lines put their pixels) with right and bottom edges excluded, then outlined with
 * the pen through all the points. */
EXPORT int Polygon(int hdc, const POINTAPI *p, int n)
{
    Obj *d = get(hdc, K_DC);
    Surf s;
    long l, t, r, b;
    if (!d || !bbox(p, n, &l, &t, &r, &b)) return 0;
    Obj *pen = get(d->pen, K_PEN), *br = get(d->brush, K_BRUSH);
    int m = pen_margin(pen);
    if (!surf_begin(d, l - m, t - m, r + m + 1, b + m + 1, 1, &s)) return 1;
    double *xs = malloc(sizeof(double) * n);
    long y0 = t > s.y0 ? t : s.y0, y1 = b < s.y0 + s.h ? b : s.y0 + s.h;
    for (long y = y0; xs && br->style != BS_NULL && y < y1; y++) {
        double yc = y;
        int k = 0;
        for (int i = 0; i < n; i++) {
            const POINTAPI *a = &p[i], *c = &p[(i + 1) % n];
            if ((a->y <= yc) != (c->y <= yc))
                xs[k++] = a->x + (yc - a->y) * ((double)c->x - a->x) / ((double)c->y - a->y);
        }
        qsort(xs, k, sizeof(double), cmp_double);
        for (int i = 0; i + 1 < k; i += 2)
            span(&s, y, (long)ceil(xs[i]), (long)ceil(xs[i + 1]) - 1, br->color);
    }
    free(xs);
    for (int i = 0; i < n; i++) seg(&s, pen, p[i].x, p[i].y, p[(i + 1) % n].x, p[(i + 1) % n].y);
    surf_end(&s);
    return 1;
}

/* Polyline: the segments between the points, each without its end point, like LineTo. */
EXPORT int Polyline(int hdc, const POINTAPI *p, int n)
{
    Obj *d = get(hdc, K_DC);
    Surf s;
    long l, t, r, b;
    if (!d || !bbox(p, n, &l, &t, &r, &b)) return 0;
    Obj *pen = get(d->pen, K_PEN);
    int m = pen_margin(pen);
    if (!surf_begin(d, l - m, t - m, r + m + 1, b + m + 1, 1, &s)) return 1;
    for (int i = 0; i + 1 < n; i++) seg(&s, pen, p[i].x, p[i].y, p[i + 1].x, p[i + 1].y);
    surf_end(&s);
    return 1;
}
