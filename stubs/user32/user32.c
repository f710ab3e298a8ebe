/* Stand-in for user32.dll: SetWindowPos on the X11 windows of Mono's WinForms.
   Mono hands out a form's client window as its handle; the form's frame, whose place and size
   Mono reads back as the form's bounds, is that window's parent. X11 has no topmost layer, so
   HWND_TOPMOST and the other insert-after values raise the window and HWND_BOTTOM lowers it.
   SWP_HIDEWINDOW leaves the window mapped: its callers size a form while hidden, then call
   Form.Show(), which on Windows shows it again, since WinForms reads its visibility back from the
   window; Mono's Show() does nothing for a form it counts visible, so a window unmapped here
   would stay off screen. */
#include <X11/Xlib.h>

#define SWP_NOSIZE 0x1
#define SWP_NOMOVE 0x2
#define SWP_NOZORDER 0x4
#define SWP_SHOWWINDOW 0x40
#define HWND_BOTTOM 1

static Display *display;

/* A bad handle must not end the program, as Xlib's own handler would. */
static int ignore_error(Display *d, XErrorEvent *e) { (void)d; (void)e; return 0; }

static Window frame_of(Window w)
{
    Window root, parent, *children = NULL;
    unsigned int count;
    if (!XQueryTree(display, w, &root, &parent, &children, &count))
        return w;
    if (children)
        XFree(children);
    return parent == root ? w : parent;
}

int SetWindowPos(int hwnd, int insert_after, int x, int y, int cx, int cy, int flags)
{
    if (!display) {
        if (!(display = XOpenDisplay(NULL)))
            return 0;
        XSetErrorHandler(ignore_error);
    }
    Window w = frame_of((Window)(unsigned int)hwnd);
    if (!(flags & SWP_NOMOVE) && !(flags & SWP_NOSIZE))
        XMoveResizeWindow(display, w, x, y, cx, cy);
    else if (!(flags & SWP_NOMOVE))
        XMoveWindow(display, w, x, y);
    else if (!(flags & SWP_NOSIZE))
        XResizeWindow(display, w, cx, cy);
    if (!(flags & SWP_NOZORDER)) {
        if (insert_after == HWND_BOTTOM)
            XLowerWindow(display, w);
        else
            XRaiseWindow(display, w);
    }
    if (flags & SWP_SHOWWINDOW)
        XMapWindow(display, w);
    XSync(display, False);
    return 1;
}
