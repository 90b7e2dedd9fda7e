/* Stand-in for the calls the program makes into Windows' kernel32.dll, not Windows: there is no
 * WOW64 here, so file system redirection only hands out and takes back a token. Built by
 * stubs/run into libkernel32.so, which Mono opens for Lib "kernel32". */
#include <stdint.h>
#include <stdlib.h>

typedef int BOOL;
typedef void *HANDLE;

static int redirection_token;

BOOL Wow64DisableWow64FsRedirection(void **OldValue)
{
    *OldValue = &redirection_token;
    return 1;
}

BOOL Wow64RevertWow64FsRedirection(void *OldValue)
{
    (void)OldValue;
    return 1;
}

/* Frees what the advapi32 stand-in allocated with malloc. */
void *LocalFree(void *hMem)
{
    free(hMem);
    return NULL;
}

/* The pseudo handle of the current process, as on Windows. */
HANDLE GetCurrentProcess(void)
{
    return (HANDLE)(intptr_t)-1;
}

BOOL CloseHandle(HANDLE hObject)
{
    (void)hObject;
    return 1;
}
