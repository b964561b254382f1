/*
 * Stand-in for the Windows shell's ShellExecuteEx (shell32.dll), which this machine lacks.
 * It shows no Properties sheet: it prints the verb and the file it was asked for to standard
 * output and reports success. Like the real call it rejects a structure whose cbSize is not its
 * size, printing nothing. AudioGuru.exe.config maps shell32.dll to this library for Mono.
 */
#include <stdio.h>

/* SHELLEXECUTEINFO in its native layout: handles and pointers are pointer-sized. */
typedef struct {
    unsigned int cbSize, fMask;
    void *hwnd;
    const char *lpVerb, *lpFile, *lpParameters, *lpDirectory;
    int nShow;
    void *hInstApp, *lpIDList;
    const char *lpClass;
    void *hkeyClass;
    unsigned int dwHotKey;
    void *hIcon, *hProcess;
} SHELLEXECUTEINFO;

int ShellExecuteEx(SHELLEXECUTEINFO *sei)
{
    if (sei->cbSize != sizeof(SHELLEXECUTEINFO)) return 0;
    printf("ShellExecuteEx: %s \"%s\"\n", sei->lpVerb ? sei->lpVerb : "", sei->lpFile ? sei->lpFile : "");
    fflush(stdout);
    return 1;
}
