/* Stand-in for Windows' user32.dll, with only GetLastInputInfo (called by 042_LastInputInfo).
 * Mono has no user32: its DllImport probing finds "user32.dll" as libuser32.so beside the program.
 * The last input is the X server's (the display in DISPLAY, e.g. Xvfb) as its screen-saver
 * extension reports it: the time since the last key or pointer event. dwTime is given in the time
 * base of Environment.TickCount under Mono (CLOCK_MONOTONIC, milliseconds). Without a display, or
 * without the extension, the call fails (returns 0), as GetLastInputInfo does. */
#include <time.h>
#include <X11/Xlib.h>
#include <X11/extensions/scrnsaver.h>

typedef struct { unsigned int cbSize; unsigned int dwTime; } LASTINPUTINFO;

int GetLastInputInfo(LASTINPUTINFO *plii)
{
    struct timespec ts;
    int event_base, error_base, ok = 0;
    Display *display;
    XScreenSaverInfo *info;

    if (plii == NULL || plii->cbSize != sizeof(LASTINPUTINFO))
        return 0;
    display = XOpenDisplay(NULL);
    if (display == NULL)
        return 0;
    info = XScreenSaverAllocInfo();
    if (info != NULL && XScreenSaverQueryExtension(display, &event_base, &error_base)
        && XScreenSaverQueryInfo(display, DefaultRootWindow(display), info)
        && clock_gettime(CLOCK_MONOTONIC, &ts) == 0) {
        plii->dwTime = (unsigned int)((unsigned long long)ts.tv_sec * 1000 + ts.tv_nsec / 1000000 - info->idle);
        ok = 1;
    }
    if (info != NULL)
        XFree(info);
    XCloseDisplay(display);
    return ok;
}
