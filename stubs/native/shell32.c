/* Stand-in for the Windows DLL shell32.dll (built as libshell32.so for Mono on Linux); not the Windows DLL.
   ShellExecuteA hands the file or address to xdg-open without waiting; 2 (ERROR_FILE_NOT_FOUND) without it. */
#define _GNU_SOURCE
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <unistd.h>
#include <sys/wait.h>

intptr_t ShellExecuteA(void *hwnd, const char *op, const char *file, const char *params, const char *dir, int show)
{
    char *p = getenv("PATH") ? strdup(getenv("PATH")) : NULL, *d, *save, exe[4096];
    char *argv[] = {"xdg-open", (char *)file, NULL};
    int found = 0;
    pid_t pid;
    for (d = p ? strtok_r(p, ":", &save) : NULL; d && !found; d = strtok_r(NULL, ":", &save))
        snprintf(exe, sizeof exe, "%s/xdg-open", d), found = !access(exe, X_OK);
    free(p);
    if (!found || !file) return 2;
    /* The middle child exits at once, so xdg-open runs on detached and leaves no zombie. */
    if ((pid = fork()) == 0) {
        if (fork() == 0) { setsid(); execv(exe, argv); }
        _exit(0);
    }
    if (pid < 0) return 2;
    waitpid(pid, NULL, 0);
    return 42;
}
