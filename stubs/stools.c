/* Stand-in for stools.dll (the MIDI sequencer and wave mixer mwar uses), for running mwar under
 * Mono on Linux; not the real library. There is no sound device, so nothing is heard, but the
 * sequencer reads Standard MIDI Files (format 0/1) and keeps time and state from them: the
 * position advances with the monotonic clock through the file's tempo map times the tempo
 * percentage, computed when asked (no threads), with loop, stop/continue and fade-out; per
 * channel it reports the sounding notes, program, volume, pan and pitch bend. The wave side
 * reads RIFF WAVE data per sound id and counts plays. Only the calls the game makes exist. */
#include "mwstubs.h"
#include <math.h>
#include <stdio.h>

/* ---------------- MIDI ---------------- */

typedef struct { uint32_t tick, seq, tempo; uint8_t st, a, b; } Ev;   /* st 0xFF: tempo change */
typedef struct { uint32_t tick; double us, uspq; } Tempo;  /* time at tick (at 100 %), us/quarter */
typedef struct { uint8_t on[128], pc, pan, rev, cos, vol; int pb; } Chan;
typedef struct { uint8_t note[16], pc, cc, pan, rev, cos, vol; int16_t pb; } STPlayInfo;  /* 24 bytes */

static struct {
    Ev *ev; int nev, cap;
    Tempo *tm; int ntm;
    double tpq;                /* ticks per quarter note (SMPTE files: ticks per second) */
    uint32_t length;           /* tick of the last event */
    int loaded, playing, fading, tempo_pct, key;
    long loop_top;             /* -1: no loop */
    double pos_us;             /* file time (us at 100 %) reached at real time base_rt */
    uint64_t base_rt, fade_end;
    unsigned pass, scanned_pass;   /* pass changes when play jumps back; the scan then restarts */
    Chan ch[16]; int cursor; uint32_t scanned;   /* channel state after events [0, cursor) */
} M = {.tempo_pct = 100, .loop_top = -1, .pass = 1};

static uint32_t be32(const uint8_t *p) { return (uint32_t)p[0] << 24 | p[1] << 16 | p[2] << 8 | p[3]; }
static unsigned be16(const uint8_t *p) { return p[0] << 8 | p[1]; }

static int varlen(const uint8_t **p, const uint8_t *end, uint32_t *v)
{
    *v = 0;
    for (int i = 0; i < 4 && *p < end; i++) {
        uint8_t c = *(*p)++;
        *v = *v << 7 | (c & 0x7f);
        if (!(c & 0x80)) return 1;
    }
    return 0;
}

static void add_ev(Ev e)
{
    if (M.nev == M.cap) {
        M.cap = M.cap ? 2 * M.cap : 1024;
        M.ev = realloc(M.ev, sizeof(Ev) * M.cap);
    }
    e.seq = (uint32_t)M.nev;
    M.ev[M.nev++] = e;
}

/* One MTrk chunk's events: notes, controllers, programs, pitch bends and tempos are kept. */
static int parse_track(const uint8_t *p, const uint8_t *end)
{
    uint32_t tick = 0, d, len;
    uint8_t run = 0;
    while (p < end) {
        if (!varlen(&p, end, &d) || p >= end) return 0;
        tick += d;
        if (tick > M.length) M.length = tick;
        uint8_t st = *p;
        if (st & 0x80) p++;
        else if (run) st = run;                       /* running status */
        else return 0;
        if (st == 0xff) {                             /* meta event */
            run = 0;
            if (p >= end) return 0;
            uint8_t type = *p++;
            if (!varlen(&p, end, &len) || len > (uint32_t)(end - p)) return 0;
            if (type == 0x51 && len >= 3) add_ev((Ev){.tick = tick, .st = 0xff, .tempo = p[0] << 16 | p[1] << 8 | p[2]});
            p += len;
            if (type == 0x2f) return 1;               /* end of track */
        } else if (st == 0xf0 || st == 0xf7) {        /* sysex: skipped */
            run = 0;
            if (!varlen(&p, end, &len) || len > (uint32_t)(end - p)) return 0;
            p += len;
        } else if (st > 0xf0) {                       /* stray system messages */
            run = 0;
            p += st == 0xf2 ? 2 : st == 0xf1 || st == 0xf3 ? 1 : 0;
        } else {
            int nd = (st & 0xe0) == 0xc0 ? 1 : 2;     /* Cx, Dx have one data byte */
            run = st;
            if (end - p < nd) return 0;
            Ev e = {.tick = tick, .st = st, .a = p[0] & 0x7f, .b = nd == 2 ? p[1] & 0x7f : 0};
            p += nd;
            if ((st & 0xf0) != 0xa0 && (st & 0xf0) != 0xd0) add_ev(e);
        }
    }
    return 1;
}

static int cmp_ev(const void *a, const void *b)
{
    const Ev *x = a, *y = b;
    return x->tick != y->tick ? (x->tick < y->tick ? -1 : 1) : (x->seq < y->seq ? -1 : x->seq > y->seq);
}

static double us_at(uint32_t tick)
{
    int i = M.ntm - 1;
    while (i > 0 && M.tm[i].tick > tick) i--;
    return M.tm[i].us + (tick - M.tm[i].tick) * M.tm[i].uspq / M.tpq;
}

static const Tempo *tempo_at_us(double us)
{
    int i = M.ntm - 1;
    while (i > 0 && M.tm[i].us > us) i--;
    return &M.tm[i];
}

static uint32_t tick_at(double us)
{
    const Tempo *t = tempo_at_us(us);
    double k = t->tick + (us - t->us) * M.tpq / t->uspq + 1e-6;
    return k >= M.length ? M.length : k <= 0 ? 0 : (uint32_t)k;
}

/* Parses a whole SMF of len bytes into M; 0 if it is not one. */
static int parse_smf(const uint8_t *p, size_t len)
{
    if (len < 14 || memcmp(p, "MThd", 4)) return 0;
    uint32_t hl = be32(p + 4);
    unsigned fmt = be16(p + 8), ntr = be16(p + 10), div = be16(p + 12), found = 0;
    if (hl < 6 || hl > len - 8 || fmt > 1 || !ntr || !div) return 0;
    const uint8_t *q = p + 8 + hl, *end = p + len;
    while (found < ntr && end - q >= 8) {
        uint32_t cl = be32(q + 4);
        if (cl > (size_t)(end - q) - 8) return 0;
        if (!memcmp(q, "MTrk", 4)) {
            if (!parse_track(q + 8, q + 8 + cl)) return 0;
            found++;
        }
        q += 8 + cl;
    }
    if (!found) return 0;
    qsort(M.ev, M.nev, sizeof(Ev), cmp_ev);
    int smpte = div & 0x8000;
    if (smpte) {                                  /* frames per second x ticks per frame */
        int fps = -(int8_t)(div >> 8);
        M.tpq = (fps == 29 ? 29.97 : fps) * (div & 0xff);
    } else M.tpq = div;
    M.tm = malloc(sizeof(Tempo) * (M.nev + 1));
    M.tm[0] = (Tempo){0, 0, smpte ? 1e6 : 500000};
    M.ntm = 1;
    for (int i = 0; !smpte && i < M.nev; i++) {
        if (M.ev[i].st != 0xff || !M.ev[i].tempo) continue;
        Tempo *t = &M.tm[M.ntm - 1];
        if (t->tick == M.ev[i].tick) t->uspq = M.ev[i].tempo;
        else M.tm[M.ntm++] = (Tempo){M.ev[i].tick, us_at(M.ev[i].tick), M.ev[i].tempo};
    }
    return 1;
}

/* Reading a song stops the current one and starts the new one at tempo 100 % and key 0; on
 * failure no song is loaded. */
static int load(const uint8_t *p, size_t len)
{
    free(M.ev); free(M.tm);
    M.ev = NULL; M.tm = NULL; M.nev = M.cap = M.ntm = 0; M.length = 0;
    M.playing = M.fading = 0; M.pos_us = 0; M.loop_top = -1; M.pass++;
    M.tempo_pct = 100; M.key = 0;
    M.loaded = p && parse_smf(p, len);
    return M.loaded;
}

/* Brings the position up to now (end of song, loop, end of fade). */
static void advance(void)
{
    if (!M.playing) return;
    uint64_t now = mw_now_us();
    int faded = M.fading && now >= M.fade_end;
    if (faded) now = M.fade_end;
    double us = M.pos_us + (double)(now - M.base_rt) * M.tempo_pct / 100.0, end = us_at(M.length);
    if (us >= end) {
        if (M.loop_top >= 0 && M.loop_top < (long)M.length) {
            double top = us_at((uint32_t)M.loop_top);
            us = top + fmod(us - end, end - top);
            M.pass++;
        } else { us = end; M.playing = 0; }
    }
    M.pos_us = us;
    M.base_rt = now;
    if (faded) M.playing = M.fading = 0;
}

static uint32_t position(void) { advance(); return M.loaded ? tick_at(M.pos_us) : 0; }

/* Channel state at tick: the events up to it applied in order (rescanned after a jump back). */
static void sync_channels(uint32_t tick)
{
    if (M.scanned_pass != M.pass || tick < M.scanned) {
        memset(M.ch, 0, sizeof M.ch);
        for (int c = 0; c < 16; c++) { M.ch[c].vol = 100; M.ch[c].pan = 64; M.ch[c].pb = 8192; }
        M.cursor = 0;
        M.scanned_pass = M.pass;
    }
    for (; M.cursor < M.nev && M.ev[M.cursor].tick <= tick; M.cursor++) {
        const Ev *e = &M.ev[M.cursor];
        Chan *c = &M.ch[e->st & 0x0f];
        switch (e->st & 0xf0) {
        case 0x80: c->on[e->a] = 0; break;
        case 0x90: c->on[e->a] = e->b > 0; break;
        case 0xc0: c->pc = e->a; break;
        case 0xe0: c->pb = e->a | e->b << 7; break;
        case 0xb0:
            if (e->a == 7) c->vol = e->b;
            else if (e->a == 10) c->pan = e->b;
            else if (e->a == 91) c->rev = e->b;
            else if (e->a == 93) c->cos = e->b;
            else if (e->a == 121) c->pb = 8192;                       /* reset controllers */
            else if (e->a == 120 || e->a == 123) memset(c->on, 0, sizeof c->on);  /* all off */
            break;
        }
    }
    M.scanned = tick;
}

EXPORT int MTReadFile(const char *name)
{
    char *path = mw_path(name);
    FILE *f = path ? fopen(path, "rb") : NULL;
    uint8_t *buf = NULL;
    long n = -1;
    free(path);
    if (f && !fseek(f, 0, SEEK_END) && (n = ftell(f)) > 0 && n < (1L << 28) && !fseek(f, 0, SEEK_SET) &&
        (buf = malloc(n)) && fread(buf, 1, n, f) != (size_t)n) n = -1;
    if (f) fclose(f);
    int ok = load(n > 0 ? buf : NULL, n > 0 ? (size_t)n : 0);
    free(buf);
    return ok;
}

/* Only a pointer arrives: the size comes from the chunk headers (MThd, then chunks until the
 * header's number of MTrk chunks is reached). */
EXPORT int MTReadBytes(const uint8_t *p)
{
    size_t n;
    unsigned found = 0, ntr;
    if (!p || memcmp(p, "MThd", 4) || be32(p + 4) < 6 || be32(p + 4) > 256) return load(NULL, 0);
    n = 8 + be32(p + 4);
    ntr = be16(p + 10);
    while (found < ntr) {
        const uint8_t *c = p + n;
        for (int i = 0; i < 4; i++)
            if (c[i] < 0x20 || c[i] > 0x7e) return load(found ? p : NULL, n);  /* no more chunks */
        if (be32(c + 4) > (1u << 26)) return load(NULL, 0);
        found += !memcmp(c, "MTrk", 4);
        n += 8 + be32(c + 4);
    }
    return load(p, n);
}

EXPORT int MTPlay(void)
{
    if (!M.loaded) return 0;
    M.pos_us = 0; M.base_rt = mw_now_us();
    M.playing = 1; M.fading = 0; M.pass++;
    return 1;
}

EXPORT int MTStop(void)
{
    advance();
    M.playing = M.fading = 0;
    return 1;
}

EXPORT int MTCont(void)
{
    if (!M.loaded) return 0;
    if (!M.playing) { M.base_rt = mw_now_us(); M.playing = 1; }
    M.fading = 0;
    return 1;
}

/* Play fades out over ms milliseconds and then stops. */
EXPORT int MTFadeOut(int ms)
{
    advance();
    if (M.playing && ms <= 0) M.playing = 0;
    else if (M.playing) { M.fading = 1; M.fade_end = mw_now_us() + (uint64_t)ms * 1000; }
    return 1;
}

EXPORT int MTIsPlay(void)
{
    advance();
    return M.playing;
}

/* At the end of the song play goes on from this tick, for ever; negative: no loop. */
EXPORT void MTSetLoopTop(int tick)
{
    M.loop_top = tick < 0 ? -1 : tick;
}

/* Tempo as a percentage of the file's (100 = as written). */
EXPORT void MTSetTempo(int percent)
{
    advance();
    M.tempo_pct = percent < 1 ? 1 : percent > 1000 ? 1000 : percent;
}

/* Transposes the notes MTGetPlayInfo reports by n semitones. */
EXPORT void MTSetKey(int n)
{
    M.key = n;
}

EXPORT int MTGetPlayCount(void)
{
    return (int)position();
}

EXPORT int MTGetLength(void)
{
    return M.loaded ? (int)M.length : 0;
}

/* The file's tempo at the position, in beats per minute. */
EXPORT int MTGetTempo(void)
{
    advance();
    if (!M.loaded) return 0;
    return (int)lround(60000000.0 / tempo_at_us(M.pos_us)->uspq);
}

EXPORT int MTGetPlayInfo(int channel, STPlayInfo *info)
{
    uint32_t t = position();
    if (!info) return 0;
    memset(info, 0, sizeof *info);
    if (channel < 0 || channel > 15) return 1;
    sync_channels(M.loaded ? t : 0);
    const Chan *c = &M.ch[channel];
    for (int n = 0; M.playing && n < 128; n++) {   /* nothing sounds while stopped */
        int k = n + M.key;
        if (c->on[n] && k >= 0 && k < 128) info->note[k >> 3] |= (uint8_t)(1 << (k & 7));
    }
    info->pc = c->pc; info->pan = c->pan; info->rev = c->rev; info->cos = c->cos;
    info->vol = c->vol; info->pb = (int16_t)(c->pb - 8192);
    return 1;
}

/* ---------------- waves ---------------- */

#define NWAVE 64
typedef struct {
    int loaded, format, channels, rate, bits, mix, volume;
    uint32_t bytes; uint8_t *data;
    unsigned plays; uint64_t last_play;
} Wave;
static struct { int open; Wave w[NWAVE]; } W;

static uint32_t le32(const uint8_t *p) { return p[0] | p[1] << 8 | p[2] << 16 | (uint32_t)p[3] << 24; }
static unsigned le16(const uint8_t *p) { return p[0] | p[1] << 8; }

EXPORT int STInit(int hwnd, int reserved)
{
    (void)hwnd; (void)reserved;
    W.open = 1;
    return 1;
}

EXPORT int STEnd(void)
{
    for (int i = 0; i < NWAVE; i++) free(W.w[i].data);
    memset(&W, 0, sizeof W);
    return 1;
}

/* Reads RIFF WAVE data (its size from the RIFF header) as sound id; mix is how many copies
 * may sound at once. */
EXPORT int STReadBytes(int id, const uint8_t *p, int mix)
{
    Wave w = {.mix = mix, .volume = 100};
    const uint8_t *data = NULL;
    if (!W.open || id < 0 || id >= NWAVE || !p || memcmp(p, "RIFF", 4) || memcmp(p + 8, "WAVE", 4)) return 0;
    uint32_t total = le32(p + 4);
    if (total < 4 || total > (1u << 28)) return 0;
    const uint8_t *q = p + 12, *end = p + 8 + total;
    while (end - q >= 8) {
        uint32_t cl = le32(q + 4);
        if (cl > (size_t)(end - q) - 8) cl = (uint32_t)(end - q - 8);   /* a cut last chunk */
        if (!memcmp(q, "fmt ", 4) && cl >= 16) {
            w.format = le16(q + 8); w.channels = le16(q + 10);
            w.rate = (int)le32(q + 12); w.bits = le16(q + 22);
        } else if (!memcmp(q, "data", 4)) { data = q + 8; w.bytes = cl; }
        q += 8 + cl + (cl & 1);
    }
    if (!w.channels || w.rate <= 0 || !data || !(w.data = malloc(w.bytes ? w.bytes : 1))) return 0;
    memcpy(w.data, data, w.bytes);
    w.loaded = 1;
    free(W.w[id].data);
    W.w[id] = w;
    return 1;
}

/* Nothing is heard: playing a loaded sound is counted. */
EXPORT void STPlay(int id)
{
    if (W.open && id >= 0 && id < NWAVE && W.w[id].loaded) {
        W.w[id].plays++;
        W.w[id].last_play = mw_now_us();
    }
}

EXPORT void STSetVolume(int id, int volume)
{
    if (id >= 0 && id < NWAVE) W.w[id].volume = volume < 0 ? 0 : volume;
}
