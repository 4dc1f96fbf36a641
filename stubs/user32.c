/* Stands in for user32.dll's GetDesktopWindow and GetWindowRect: the X root window of $DISPLAY, 0 without one. */
#include <X11/Xlib.h>
typedef struct { int left, top, right, bottom; } RECT;
static Display *dpy(void) { static Display *d; if (!d) d = XOpenDisplay(NULL); return d; }
int GetDesktopWindow(void) { Display *d = dpy(); return d ? (int)DefaultRootWindow(d) : 0; }
int GetWindowRect(int hwnd, RECT *r) {
    Display *d = dpy(); Window root; int x, y; unsigned int w, h, b, depth;
    if (!d || !XGetGeometry(d, DefaultRootWindow(d), &root, &x, &y, &w, &h, &b, &depth)) return 0;
    r->left = x; r->top = y; r->right = x + (int)w; r->bottom = y + (int)h;
    return 1;
}
