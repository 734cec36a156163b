/* Stand-in for Windows' user32.dll hook calls, with only SetWindowsHookEx, CallNextHookEx and
 * UnhookWindowsHookEx (called by 056_ElriZaServices' KeyboardInput, MouseInput and WindowHookHandler).
 * There is no Windows message loop here, so no keyboard, mouse or window message ever reaches a hook:
 * a hook is registered (a non-zero handle is given back) and never called, and unhooking a
 * registered handle succeeds once. */
#include <stdint.h>
#include <stdlib.h>

typedef intptr_t (*HOOKPROC)(int code, intptr_t wParam, intptr_t lParam);

struct hook { int idHook; HOOKPROC lpfn; int dwThreadId; };

void *SetWindowsHookEx(int idHook, HOOKPROC lpfn, void *hmod, int dwThreadId)
{
    struct hook *h;

    (void)hmod;
    if (lpfn == NULL || (h = malloc(sizeof *h)) == NULL)
        return NULL;
    h->idHook = idHook;
    h->lpfn = lpfn;
    h->dwThreadId = dwThreadId;
    return h;
}

intptr_t CallNextHookEx(void *hhk, int nCode, intptr_t wParam, intptr_t lParam)
{
    /* no other hook is chained behind any registered one */
    (void)hhk; (void)nCode; (void)wParam; (void)lParam;
    return 0;
}

int UnhookWindowsHookEx(void *hhk)
{
    if (hhk == NULL)
        return 0;
    free(hhk);
    return 1;
}
