/* Stand-in for the Windows Mobile device's coredll.dll: only the calls that CallingCardUI makes. */
#include <spawn.h>
#include <stdio.h>
#include <stdlib.h>
#include "utf16.h"

#define LMEM_ZEROINIT 0x40
#define EM_SETINPUTMODE 0xDE

extern char **environ;

/* SHELLEXECUTEINFO as far as lpFile, the one field read here */
typedef struct {
    uint32_t cbSize, fMask;
    void *hwnd, *lpVerb;
    const uint16_t *lpFile;
} SHELLEXECUTEINFO;

void *LocalAlloc(int flags, int size)
{
    return (flags & LMEM_ZEROINIT) ? calloc(1, size) : malloc(size);
}

void LocalFree(void *ptr)
{
    free(ptr);
}

/* no windows here: one fixed handle */
int GetFocus(void)
{
    return 1;
}

int SendMessage(int hWnd, int wMsg, int wParam, int lParam)
{
    if (wMsg != EM_SETINPUTMODE) return 0;
    printf("input mode %d\n", lParam);
    fflush(stdout);
    return 1;
}

/* starts the program without waiting for it */
int ShellExecuteEx(SHELLEXECUTEINFO *ex)
{
    char sFile[4096];
    char *argv[] = {utf8(ex->lpFile, sFile, sizeof sFile), NULL};
    pid_t pid;

    return posix_spawn(&pid, sFile, NULL, NULL, argv, environ) == 0;
}
