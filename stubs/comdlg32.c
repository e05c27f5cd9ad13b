/* Stand-in for Windows' comdlg32.dll, for running mwar under Mono on Linux; not the real library.
 * GetOpenFileNameA as a plain prompt: the dialog's title and filter go to stderr, one path is
 * read from standard input; an empty line or end of input is Cancel. The path goes back with
 * '\' between its folders, as the dialog gives it. */
#include "mwstubs.h"
#include <stdio.h>

/* OPENFILENAME as mwar's VB code declares it (handles as Integer), as Mono lays it out on a
 * 64-bit system: 120 bytes, string fields as char* (UTF-8 copies made by Mono). */
typedef struct {
    int32_t lStructSize, hwndOwner, hInstance;
    char *lpstrFilter, *lpstrCustomFilter;
    int32_t nMaxCustFilter, nFilterIndex;
    char *lpstrFile;
    int32_t nMaxFile;
    char *lpstrFileTitle;
    int32_t nMaxFileTitle;
    char *lpstrInitialDir, *lpstrTitle;
    int32_t Flags;
    int16_t nFileOffset, nFileExtension;
    char *lpstrDefExt;
    int32_t lCustData, lpfnHook;
    char *lpTemplateName;
} OFN;

/* lpstrFile: Mono hands over a copy of the managed string that ends at its first NUL, and its
 * buffer's size cannot be known from here, so the game's 512-NUL string arrives as "" and the
 * path cannot safely be written in place. It goes into a new malloc'd buffer of nMaxFile bytes
 * stored in lpstrFile: Mono turns that back into the managed string after the call and frees it
 * (it frees whatever lpstrFile then points to). The old buffer is Mono's and is left alone.
 * lpstrFilter: for the same reason only its first string (the first description) arrives, so
 * only that is shown; reading past its NUL would read past Mono's copy. */
EXPORT int GetOpenFileNameA(OFN *o)
{
    char line[4096];
    if (!o || o->lStructSize != (int32_t)sizeof(OFN) || o->nMaxFile <= 0) return 0;
    fprintf(stderr, "GetOpenFileName: %s\n", o->lpstrTitle && *o->lpstrTitle ? o->lpstrTitle : "Open");
    if (o->lpstrFilter && *o->lpstrFilter) fprintf(stderr, "  files of type: %s\n", o->lpstrFilter);
    if (o->lpstrInitialDir && *o->lpstrInitialDir) fprintf(stderr, "  folder: %s\n", o->lpstrInitialDir);
    fprintf(stderr, "  enter a path (empty line = Cancel): ");
    fflush(stderr);
    if (!fgets(line, sizeof line, stdin)) { fprintf(stderr, "\n"); return 0; }
    line[strcspn(line, "\r\n")] = 0;
    if (!*line) return 0;
    char *buf = calloc(1, (size_t)o->nMaxFile);
    if (!buf) return 0;
    strncpy(buf, line, (size_t)o->nMaxFile - 1);
    /* The dialog returns a Windows path: its folders are joined with '\', as the game's GetPath and
     * TakeAwayPath expect (MONO_IOMAP and mw_path take it back). */
    for (char *c = buf; *c; c++)
        if (*c == '/') *c = '\\';
    const char *name = strrchr(buf, '\\'), *dot;
    name = name ? name + 1 : buf;
    dot = strrchr(name, '.');
    o->nFileOffset = (int16_t)(name - buf);
    o->nFileExtension = (int16_t)(dot ? dot + 1 - buf : 0);
    o->lpstrFile = buf;
    return 1;
}
