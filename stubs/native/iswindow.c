/* Stands in for user32.dll's IsWindow: asks the X server (DISPLAY) whether the window id exists. */
#include <X11/Xlib.h>

static int failed;

static int on_error(Display *dpy, XErrorEvent *ev)
{
    failed = 1;
    return 0;
}

/* Nonzero when hWnd is a window on the X server; 0 for any other id or when there is no display. */
int IsWindow(int hWnd)
{
    XWindowAttributes attr;
    XErrorHandler old;
    Display *dpy = XOpenDisplay(NULL);
    int ok;

    if (!dpy)
        return 0;
    failed = 0;
    old = XSetErrorHandler(on_error);
    ok = XGetWindowAttributes(dpy, (Window)(unsigned int)hWnd, &attr);
    XSync(dpy, False);
    XSetErrorHandler(old);
    XCloseDisplay(dpy);
    return ok && !failed;
}
