/* Stand-in for the Windows ScreenSnaperHelper.dll, for Mono on X11: GetSnapType captures the
   24-bit display into a libgdiplus bitmap, the handle Mono's Image.FromHbitmap takes. */
#include <stdlib.h>
#include <X11/Xlib.h>
#include <X11/Xutil.h>
#include <X11/cursorfont.h>

typedef struct { unsigned int version; void *callback; int noThread, noCodecs; } StartupInput;
int GdiplusStartup(unsigned long *token, const StartupInput *input, void *output);
int GdipCreateBitmapFromScan0(int w, int h, int stride, int format, char *scan0, void **bitmap);
int GdipCloneImage(void *image, void **clone);
int GdipDisposeImage(void *image);

static int ignore_error(Display *dpy, XErrorEvent *e) { return 0; }

/* The top-level window that holds the focus, or is under the pointer if that has it. */
static Window active_window(Display *dpy, Window root)
{
    Window win, parent, r, *children;
    unsigned int n;
    int i;
    XGetInputFocus(dpy, &win, &i);
    if (win == PointerRoot) {
        XQueryPointer(dpy, root, &r, &win, &i, &i, &i, &i, &n);
        return win;
    }
    while (win != None && XQueryTree(dpy, win, &r, &parent, &children, &n)) {
        if (children) XFree(children);
        if (parent == root) return win;
        win = parent;
    }
    return None;
}

static XRectangle span(int x0, int y0, int x1, int y1)
{
    XRectangle r = { x0 < x1 ? x0 : x1, y0 < y1 ? y0 : y1, abs(x1 - x0), abs(y1 - y0) };
    return r;
}

/* The user presses, drags and releases the grabbed pointer; an outline follows. */
static XRectangle drag_region(Display *dpy, Window root)
{
    XGCValues v = { .function = GXxor, .foreground = WhitePixel(dpy, 0), .subwindow_mode = IncludeInferiors };
    GC gc = XCreateGC(dpy, root, GCFunction | GCForeground | GCSubwindowMode, &v);
    XEvent ev;
    XRectangle r = { 0, 0, 0, 0 };
    int pressed = 0, x0 = 0, y0 = 0;
    if (XGrabPointer(dpy, root, False, ButtonPressMask | ButtonReleaseMask | PointerMotionMask, GrabModeAsync,
                     GrabModeAsync, None, XCreateFontCursor(dpy, XC_crosshair), CurrentTime) == GrabSuccess) {
        do {
            XNextEvent(dpy, &ev);
            if (!pressed && ev.type != ButtonPress)
                continue;
            if (pressed) /* erases the last outline */
                XDrawRectangle(dpy, root, gc, r.x, r.y, r.width, r.height);
            if (ev.type == ButtonPress) {
                pressed = 1;
                x0 = ev.xbutton.x_root;
                y0 = ev.xbutton.y_root;
            }
            r = span(x0, y0, ev.xbutton.x_root, ev.xbutton.y_root);
            if (ev.type != ButtonRelease)
                XDrawRectangle(dpy, root, gc, r.x, r.y, r.width, r.height);
        } while (!pressed || ev.type != ButtonRelease);
        XUngrabPointer(dpy, CurrentTime);
    }
    XFreeGC(dpy, gc);
    return r;
}

/* A bitmap that owns a copy of the rectangle's pixels; NULL when empty. */
static void *capture(Display *dpy, Window win, XRectangle r)
{
    void *scan = NULL, *bitmap = NULL;
    XImage *image = r.width && r.height ? XGetImage(dpy, win, r.x, r.y, r.width, r.height, AllPlanes, ZPixmap) : NULL;
    int x, y;
    if (!image) return NULL;
    /* libgdiplus would save BGRX's X, which comes as 0, as alpha. */
    for (y = 0; y < r.height; y++)
        for (x = 0; x < r.width; x++)
            image->data[y * image->bytes_per_line + 4 * x + 3] = (char)0xFF;
    GdipCreateBitmapFromScan0(r.width, r.height, image->bytes_per_line, 0x00022009 /* 32bppRGB */, image->data, &scan);
    if (scan) {
        GdipCloneImage(scan, &bitmap);
        GdipDisposeImage(scan);
    }
    XDestroyImage(image);
    return bitmap;
}

/* 0 the whole screen, 1 the active window, 2 a region the user drags out; else NULL. */
void *GetSnapType(int type)
{
    unsigned long token;
    StartupInput input = { 1, NULL, 0, 0 };
    Display *dpy = XOpenDisplay(NULL);
    XErrorHandler previous;
    XWindowAttributes a;
    Window win;
    void *bitmap = NULL;
    if (!dpy) return NULL;
    GdiplusStartup(&token, &input, NULL);
    previous = XSetErrorHandler(ignore_error);
    win = DefaultRootWindow(dpy);
    switch (type) {
    case 1:
        win = active_window(dpy, win);
        /* fall through */
    case 0:
        if (win != None && XGetWindowAttributes(dpy, win, &a))
            bitmap = capture(dpy, win, span(0, 0, a.width, a.height));
        break;
    case 2:
        bitmap = capture(dpy, win, drag_region(dpy, win));
        break;
    }
    XCloseDisplay(dpy);
    XSetErrorHandler(previous);
    return bitmap;
}
