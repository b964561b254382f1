/*
 * Stand-in for the Windows shell's ShellExecuteEx (shell32.dll), which this machine lacks.
 * It shows no Properties sheet: it prints the verb and the file it was asked for to standard
 * output and reports success. AudioGuru.exe.config maps shell32.dll to this library for Mono.
 */
#include <stdio.h>

/* The SHELLEXECUTEINFO that FilePropertiesDialog declares: Integer fields and Ansi strings. */
typedef struct {
    int cbSize, fMask, hwnd;
    const char *lpVerb, *lpFile, *lpParameters, *lpDirectory;
    int nShow, hInstApp, lpIDList;
    const char *lpClass;
    int hkeyClass, dwHotKey, hIcon, hProcess;
} SHELLEXECUTEINFO;

int ShellExecuteEx(SHELLEXECUTEINFO *sei)
{
    printf("ShellExecuteEx: %s \"%s\"\n", sei->lpVerb ? sei->lpVerb : "", sei->lpFile ? sei->lpFile : "");
    fflush(stdout);
    return 1;
}
