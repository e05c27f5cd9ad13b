/* Stand-in for Windows' kernel32.dll, for running mwar under Mono on Linux; not the real library.
 * Profile (INI) strings with Windows' semantics on the named file ('\' taken as a path
 * separator; section and key names case-insensitive), Sleep and GetTickCount. */
#include "mwstubs.h"
#include <ctype.h>
#include <errno.h>
#include <sched.h>
#include <stdio.h>
#include <strings.h>

typedef struct { char **line; int n, cap, crlf; } Ini;

static void ini_insert(Ini *f, int at, char *s)
{
    if (f->n == f->cap) {
        f->cap = f->cap ? 2 * f->cap : 64;
        f->line = realloc(f->line, sizeof(char *) * f->cap);
    }
    if (f->n > at) memmove(f->line + at + 1, f->line + at, sizeof(char *) * (f->n - at));
    f->line[at] = s;
    f->n++;
}

static void ini_delete(Ini *f, int at, int count)
{
    for (int i = at; i < at + count; i++) free(f->line[i]);
    if (f->n > at + count) memmove(f->line + at, f->line + at + count, sizeof(char *) * (f->n - at - count));
    f->n -= count;
}

/* Reads the file's lines (without their line ends); an absent file reads as empty. */
static void ini_load(const char *path, Ini *f)
{
    char *buf = NULL;
    size_t cap = 0;
    ssize_t len;
    FILE *fp = fopen(path, "r");
    *f = (Ini){0};
    while (fp && (len = getline(&buf, &cap, fp)) >= 0) {
        while (len && (buf[len - 1] == '\n' || buf[len - 1] == '\r'))
            f->crlf |= buf[--len] == '\r';
        buf[len] = 0;
        ini_insert(f, f->n, strdup(buf));
    }
    free(buf);
    if (fp) fclose(fp);
}

static void ini_free(Ini *f)
{
    ini_delete(f, 0, f->n);
    free(f->line);
}

/* Copies s without surrounding blanks into out (size n). */
static void trimmed(const char *s, size_t len, char *out, size_t n)
{
    while (len && isspace((unsigned char)*s)) { s++; len--; }
    while (len && isspace((unsigned char)s[len - 1])) len--;
    if (len >= n) len = n - 1;
    memcpy(out, s, len);
    out[len] = 0;
}

/* A "[name]" line gives 1 and its name. */
static int section_of(const char *line, char *name, size_t n)
{
    while (isspace((unsigned char)*line)) line++;
    const char *e = *line == '[' ? strchr(line, ']') : NULL;
    if (!e) return 0;
    trimmed(line + 1, e - line - 1, name, n);
    return 1;
}

/* A "key=value" line gives 1, its key and a pointer to the value. */
static int key_of(const char *line, char *key, size_t n, const char **val)
{
    const char *eq = strchr(line, '=');
    char sect[8];
    if (!eq || *line == ';' || section_of(line, sect, sizeof sect)) return 0;
    trimmed(line, eq - line, key, n);
    *val = eq + 1;
    return 1;
}

/* Lines [*first, *end) of section app (*first is its header); 0 if there is no such section. */
static int find_section(Ini *f, const char *app, int *first, int *end)
{
    char name[1024];
    for (int i = 0; i < f->n; i++)
        if (section_of(f->line[i], name, sizeof name) && !strcasecmp(name, app)) {
            int j = i + 1;
            while (j < f->n && !section_of(f->line[j], name, sizeof name)) j++;
            *first = i; *end = j;
            return 1;
        }
    return 0;
}

static int find_key(Ini *f, int first, int end, const char *key, const char **val)
{
    char k[1024];
    for (int i = first + 1; i < end; i++)
        if (key_of(f->line[i], k, sizeof k, val) && !strcasecmp(k, key)) return i;
    return -1;
}

/* Appends name and a NUL to a list in buf; when it does not fit, ends the list as Windows does
 * (the last name cut, two NULs) and gives 0. */
static int list_add(char *buf, int size, int *pos, const char *name)
{
    int len = (int)strlen(name);
    if (*pos + len + 2 > size) {
        int fit = size - 2 - *pos;
        if (fit > 0) memcpy(buf + *pos, name, fit);
        if (size >= 2) { buf[size - 2] = 0; buf[size - 1] = 0; *pos = size - 2; }
        return 0;
    }
    memcpy(buf + *pos, name, len + 1);
    *pos += len + 1;
    return 1;
}

EXPORT int GetPrivateProfileStringA(const char *app, const char *key, const char *def, char *buf,
                                    int size, const char *file)
{
    char *path = mw_path(file), val[4096], name[1024];
    const char *v;
    int pos = 0, first, end;
    Ini f;
    if (!buf || size <= 0) { free(path); return 0; }
    ini_load(path ? path : "", &f);
    free(path);
    if (!app || !key) {                     /* lists of section names or of a section's keys */
        int full = 0;
        if (!app)
            for (int i = 0; i < f.n && !full; i++)
                full = section_of(f.line[i], name, sizeof name) && !list_add(buf, size, &pos, name);
        else if (find_section(&f, app, &first, &end))
            for (int i = first + 1; i < end && !full; i++)
                full = key_of(f.line[i], name, sizeof name, &v) && !list_add(buf, size, &pos, name);
        if (!full) buf[pos] = 0;
        ini_free(&f);
        return pos;
    }
    if (find_section(&f, app, &first, &end) && find_key(&f, first, end, key, &v) >= 0) {
        trimmed(v, strlen(v), val, sizeof val);
        size_t n = strlen(val);                /* matching quotes around a value are dropped */
        if (n >= 2 && (val[0] == '"' || val[0] == '\'') && val[n - 1] == val[0]) {
            memmove(val, val + 1, n - 2);
            val[n - 2] = 0;
        }
    } else {
        const char *d = def ? def : "";
        size_t n = strlen(d);                  /* a default loses its trailing blanks */
        while (n && d[n - 1] == ' ') n--;
        if (n >= sizeof val) n = sizeof val - 1;
        memcpy(val, d, n);
        val[n] = 0;
    }
    ini_free(&f);
    pos = (int)strlen(val);
    if (pos > size - 1) {   /* cut whole UTF-8 characters: Mono decodes the buffer afterwards */
        pos = size - 1;
        while (pos > 0 && ((unsigned char)val[pos] & 0xc0) == 0x80) pos--;
    }
    memcpy(buf, val, pos);
    buf[pos] = 0;
    return pos;
}

/* Sets key in section app to value, creating file, section or key as needed and keeping the
 * rest of the file; a NULL value removes the key, a NULL key the whole section. */
EXPORT int WritePrivateProfileStringA(const char *app, const char *key, const char *value,
                                      const char *file)
{
    char *path = mw_path(file), *line = NULL;
    const char *v;
    int first, end, ok = 0;
    Ini f;
    if (!app || !path) { free(path); return 0; }
    ini_load(path, &f);
    int have = find_section(&f, app, &first, &end);
    if (key && value) {
        line = malloc(strlen(key) + strlen(value) + 2);
        sprintf(line, "%s=%s", key, value);
    }
    if (!key) {
        if (have) ini_delete(&f, first, end - first);
    } else if (have) {
        int at = find_key(&f, first, end, key, &v);
        if (at >= 0 && value) { free(f.line[at]); f.line[at] = line; }
        else if (at >= 0) ini_delete(&f, at, 1);
        else if (value) {
            while (end > first + 1 && !*f.line[end - 1]) end--;   /* after the last non-blank */
            ini_insert(&f, end, line);
        }
    } else if (value) {
        if (f.n && *f.line[f.n - 1]) ini_insert(&f, f.n, strdup(""));
        char *hdr = malloc(strlen(app) + 3);
        sprintf(hdr, "[%s]", app);
        ini_insert(&f, f.n, hdr);
        ini_insert(&f, f.n, line);
    }
    FILE *fp = fopen(path, "w");
    if (fp) {
        for (int i = 0; i < f.n; i++) fprintf(fp, "%s%s", f.line[i], f.crlf ? "\r\n" : "\n");
        ok = fclose(fp) == 0;
    }
    ini_free(&f);
    free(path);
    return ok;
}

EXPORT void Sleep(unsigned ms)
{
    struct timespec t = {ms / 1000, (long)(ms % 1000) * 1000000L};
    if (!ms) { sched_yield(); return; }
    while (nanosleep(&t, &t) == -1 && errno == EINTR)   /* Mono's signals interrupt sleeps */
        ;
}

EXPORT unsigned GetTickCount(void)
{
    return (unsigned)(mw_now_us() / 1000);
}
