/* Stand-in for Windows' user32.dll, built as libuser32.so for Mono: the calls the program makes.
 * SetRect fills a RECT; GetCursorPos reads the pointer's position from the X display;
 * WindowFromPoint, GetWindowThreadProcessId and AttachThreadInput have nothing to do on X11
 * and return 0. */
#include <stdint.h>
#include <X11/Xlib.h>

typedef struct { int32_t left, top, right, bottom; } RECT;
typedef struct { int32_t x, y; } POINT;

int32_t SetRect(RECT *r, int32_t left, int32_t top, int32_t right, int32_t bottom) {
    if (!r) return 0;
    *r = (RECT){ left, top, right, bottom };
    return 1;
}

int32_t GetCursorPos(POINT *p) {
    static Display *d;
    Window root, child;
    int x, y, wx, wy;
    unsigned int mask;
    if (!d) d = XOpenDisplay(NULL);
    if (!p || !d || !XQueryPointer(d, DefaultRootWindow(d), &root, &child, &x, &y, &wx, &wy, &mask)) return 0;
    p->x = x;
    p->y = y;
    return 1;
}

int32_t WindowFromPoint(int32_t x, int32_t y) { return 0; }
int32_t GetWindowThreadProcessId(int32_t hwnd, int32_t *pid) { return 0; }
int32_t AttachThreadInput(int32_t attach, int32_t attach_to, int32_t fattach) { return 0; }
