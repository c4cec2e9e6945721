/* Stands in for user32.dll's IsWindow: asks the X server (DISPLAY) whether the window id exists. */
#include <X11/Xlib.h>
#include <unistd.h>

static int failed;

static int on_error(Display *dpy, XErrorEvent *ev)
{
    failed = 1;
    return 0;
}

/* Nonzero when hWnd is a window on the X server; 0 for any other id or when there is no display
   within a second. */
int IsWindow(int hWnd)
{
    XWindowAttributes attr;
    XErrorHandler old;
    Display *dpy = XOpenDisplay(NULL);
    int ok, tries;

    /* Xvfb now and then refuses a connection made just after another one closed. */
    for (tries = 1; !dpy && tries < 20; tries++) {
        usleep(50000);
        dpy = XOpenDisplay(NULL);
    }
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
