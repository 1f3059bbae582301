/* Stand-in for Windows' User32 (libUser32.so), for Mono's X11 WinForms: the two calls the
 * programs make. A registered message is 0xC000 plus the X atom of its name, so it is the same
 * in every process on the display; a posted message is the ClientMessage that Mono's WinForms
 * reads as a posted window message. */
#include <X11/Xlib.h>
#include <pthread.h>

static Display *dpy;
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;

static Display *display(void)
{
    if (!dpy)
        dpy = XOpenDisplay(NULL);
    return dpy;
}

unsigned int RegisterWindowMessageA(const char *name)
{
    unsigned int id = 0;
    pthread_mutex_lock(&lock);
    if (display())
        id = 0xC000 + (unsigned int)XInternAtom(dpy, name, False);
    pthread_mutex_unlock(&lock);
    return id;
}

int PostMessageA(long hwnd, unsigned int msg, long wParam, long lParam)
{
    XEvent ev = {0};
    int ok = 0;
    pthread_mutex_lock(&lock);
    if (display()) {
        ev.xclient.type = ClientMessage;
        ev.xclient.window = hwnd;
        ev.xclient.format = 32;
        ev.xclient.message_type = XInternAtom(dpy, "_SWF_PostMessageAtom", False);
        ev.xclient.data.l[0] = hwnd;
        ev.xclient.data.l[1] = msg;
        ev.xclient.data.l[2] = wParam;
        ev.xclient.data.l[3] = lParam;
        ok = XSendEvent(dpy, hwnd, False, NoEventMask, &ev) != 0;
        XFlush(dpy);
    }
    pthread_mutex_unlock(&lock);
    return ok;
}
