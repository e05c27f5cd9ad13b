/* Stand-in for Windows' shell32.dll, for running mwar under Mono on Linux; not the real library.
 * ShellExecuteA hands an existing file to the desktop's opener (xdg-open) when there is one. */
#include "mwstubs.h"
#include <stdio.h>
#include <sys/stat.h>
#include <sys/wait.h>
#include <unistd.h>

enum { SE_ERR_FNF = 2, SE_OK = 42 };   /* above 32 means success */

/* The full path of program `name` found on $PATH, malloc'd; NULL if absent. */
static char *on_path(const char *name)
{
    const char *p = getenv("PATH");
    while (p && *p) {
        size_t n = strcspn(p, ":");
        char *f = malloc(n + strlen(name) + 2);
        sprintf(f, "%.*s/%s", (int)n, p, name);
        if (n && access(f, X_OK) == 0) return f;
        free(f);
        p += n + (p[n] == ':');
    }
    return NULL;
}

EXPORT int ShellExecuteA(int hwnd, const char *op, const char *file, const char *params,
                         const char *dir, int show)
{
    char *path = mw_path(file), *d = mw_path(dir), *opener;
    struct stat st;
    (void)hwnd; (void)params; (void)show;
    if (path && *path && path[0] != '/' && d && *d) {    /* relative to lpDirectory */
        char *full = malloc(strlen(d) + strlen(path) + 2);
        sprintf(full, "%s/%s", d, path);
        free(path);
        path = full;
    }
    free(d);
    if (!path || !*path || stat(path, &st) != 0) { free(path); return SE_ERR_FNF; }
    fprintf(stderr, "ShellExecute: %s %s\n", op && *op ? op : "opening", path);
    if ((opener = on_path("xdg-open"))) {
        char *argv[] = {opener, path, NULL};
        pid_t pid = fork();
        if (pid == 0) {                  /* a grandchild runs the opener, so nobody waits for it */
            if (fork() == 0) { setsid(); execv(opener, argv); }
            _exit(0);
        }
        if (pid > 0) waitpid(pid, NULL, 0);
        free(opener);
    } else
        fprintf(stderr, "ShellExecute: no xdg-open here, so nothing more is done\n");
    free(path);
    return SE_OK;
}
