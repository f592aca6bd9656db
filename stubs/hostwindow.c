/* Stand-in for the host window and the Win32 calls the scanner makes (user32 SendMessage,
 * kernel32 LocalAlloc and LocalFree). Built as libuser32.dll.so: Mono finds it for user32.dll
 * through LD_LIBRARY_PATH, and LD_PRELOAD puts LocalAlloc and LocalFree into the process.
 * The window prints each WM_COPYDATA text and a newline to standard output and answers 1.
 * Handle 0 is no window and answers 0; with HOSTWINDOW_CLOSE_AFTER=n the window answers 0 from
 * message n+1 on, as when the user closed the scan dialog. */
#include <stdio.h>
#include <stdlib.h>
#include <stdint.h>

typedef struct { intptr_t dwData; int32_t cbData; void *lpData; } COPYDATASTRUCT;

static long messages;

int SendMessage(intptr_t hwnd, int msg, intptr_t wparam, COPYDATASTRUCT *cds)
{
    const char *close_after = getenv("HOSTWINDOW_CLOSE_AFTER");
    if (hwnd == 0)
        return 0;
    if (close_after && *close_after && ++messages > atol(close_after))
        return 0;
    fwrite(cds->lpData, 1, cds->cbData, stdout);
    fputc('\n', stdout);
    fflush(stdout);
    return 1;
}

void *LocalAlloc(int flags, int size)
{
    return malloc(size);
}

void *LocalFree(void *p)
{
    free(p);
    return NULL;
}
