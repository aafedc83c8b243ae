/* Stand-in for the Windows DLL user32, which Mono does not have: only GetDesktopWindow, which
   DbFileManager.start_application calls. It answers the X root window of this machine's display,
   or 0 when no display opens. Built into libuser32.so by src/start.vbproj. */
#include <stdint.h>
#include <X11/Xlib.h>

intptr_t GetDesktopWindow(void)
{
    Display *display = XOpenDisplay(NULL);
    intptr_t root = 0;
    if (display) {
        root = (intptr_t)XDefaultRootWindow(display);
        XCloseDisplay(display);
    }
    return root;
}
