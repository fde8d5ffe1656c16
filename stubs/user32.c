/*
 * Stand-in for Windows' user32.dll, built as libuser32.so for Mono on X11.
 * It holds only the eight functions that src/NativeMethods.vb declares. Under Mono a window handle
 * is an X window id, so each call does its work on that window through its own X connection.
 */
#include <stdint.h>
#include <X11/Xlib.h>
#include <X11/Xatom.h>

#define GWL_STYLE (-16)

typedef struct { int32_t left, top, right, bottom; } RECT;

static Display *display;
static int failed;

static int note_error(Display *d, XErrorEvent *e) { (void)d; (void)e; failed = 1; return 0; }

/* Opens the connection on first use; returns NULL when no X display can be had. */
static Display *x(void) {
    if (!display) display = XOpenDisplay(NULL);
    return display;
}

/* Runs the calls made between begin and end with X errors caught, so a BadWindow is a failure
 * of that call and not the end of the process. */
static int (*previous)(Display *, XErrorEvent *);
static void begin(void) { failed = 0; previous = XSetErrorHandler(note_error); }
static int end(void) { XSync(display, False); XSetErrorHandler(previous); return !failed; }

/* The style bits a window was given live in a property of the window itself. */
static Atom style_atom(void) { return XInternAtom(display, "_USER32_STYLE", False); }

int SetProcessDPIAware(void) { return 1; }

/* X11 scales nothing behind a program's back, so every window counts as DPI unaware (-1). */
intptr_t GetWindowDpiAwarenessContext(uintptr_t hwnd) { (void)hwnd; return -1; }

intptr_t SetThreadDpiAwarenessContext(intptr_t context) { (void)context; return -1; }

int32_t GetWindowLong(uintptr_t hwnd, int index) {
    Atom type;
    int format;
    unsigned long count, after;
    unsigned char *data = NULL;
    int32_t style = 0;
    if (index != GWL_STYLE || !x()) return 0;
    begin();
    if (XGetWindowProperty(display, hwnd, style_atom(), 0, 1, False, XA_CARDINAL, &type, &format,
                           &count, &after, &data) == Success && data && count == 1)
        style = (int32_t)*(unsigned long *)data;
    if (data) XFree(data);
    end();
    return style;
}

int32_t SetWindowLong(uintptr_t hwnd, int index, int32_t value) {
    int32_t old = GetWindowLong(hwnd, index);
    unsigned long stored = (uint32_t)value;
    if (index != GWL_STYLE || !x()) return 0;
    begin();
    XChangeProperty(display, hwnd, style_atom(), XA_CARDINAL, 32, PropModeReplace,
                    (unsigned char *)&stored, 1);
    return end() ? old : 0;
}

/* Mono's Handle is a client window that Mono nests alone in the window it shows, so a window that
 * is its parent's only child moves with that parent, as Windows moves a window with its frame. */
uintptr_t SetParent(uintptr_t child, uintptr_t parent) {
    Window root, old = 0, above, *children = NULL;
    unsigned int count = 0;
    if (!x()) return 0;
    begin();
    if (XQueryTree(display, child, &root, &old, &children, &count) && children) XFree(children);
    children = NULL;
    if (old && old != root && XQueryTree(display, old, &root, &above, &children, &count) && count == 1) {
        child = old;
        old = above;
    }
    if (children) XFree(children);
    XReparentWindow(display, child, parent ? parent : DefaultRootWindow(display), 0, 0);
    return end() ? old : 0;
}

int GetClientRect(uintptr_t hwnd, RECT *rect) {
    XWindowAttributes attributes;
    int found;
    if (!x()) return 0;
    begin();
    found = XGetWindowAttributes(display, hwnd, &attributes);
    if (!end() || !found) return 0;
    rect->left = rect->top = 0;
    rect->right = attributes.width;
    rect->bottom = attributes.height;
    return 1;
}

int IsWindow(uintptr_t hwnd) {
    XWindowAttributes attributes;
    int found;
    if (!hwnd || !x()) return 0;
    begin();
    found = XGetWindowAttributes(display, hwnd, &attributes);
    return end() && found;
}
