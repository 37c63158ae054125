/* Stand-in for the five user32.dll window calls that src/RaceStudioWindow.vb makes, which Mono lacks: a
 * Linux shared library over Xlib, reached through dllentry maps in TalvaLin.exe.config. A window
 * handle is an X window id; a top-level window is a child of the root window on $DISPLAY or, where a
 * window manager frames it, the window with WM_STATE within that child (the ICCCM's client window).
 * EnumWindows calls back for each until the callback returns 0; GetWindowTextW writes the title
 * (_NET_WM_NAME, else WM_NAME) as UTF-16; IsWindowVisible is "mapped and viewable"; IsIconic is
 * WM_STATE's iconic state; GetWindowRect is the window's rectangle on the screen. Mono sends every user32
 * call to the library of the first dllentry, so this one links Mono's own user32 stubs (libMonoSupportW),
 * where the program's other user32 calls are found as before. */
#include <X11/Xatom.h>
#include <X11/Xlib.h>
#include <X11/Xutil.h>
#include <pthread.h>
#include <stdlib.h>
#include <string.h>

typedef int (*enum_proc)(void *hwnd, void *lparam);
typedef struct { int left, top, right, bottom; } rect;

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static Display *dpy;
static int (*previous)(Display *, XErrorEvent *);

/* A window that went away between two calls is an error on this connection only: it is ignored,
 * and the call reports failure from its own result. Errors on other connections go on as before. */
static int on_error(Display *d, XErrorEvent *e) { return d == dpy || !previous ? 0 : previous(d, e); }

static Display *open_display(void) {
    if (!dpy && (dpy = XOpenDisplay(NULL))) previous = XSetErrorHandler(on_error);
    return dpy;
}

/* The window with WM_STATE at or below w, looked for depth first and top-most child first (a frame's
 * client usually lies above its decorations, so most of them are never walked); 0 where there is none. */
static Window client_window(Window w, Atom wm_state) {
    Atom type = None;
    int format;
    unsigned long count, after;
    unsigned char *state = NULL;
    if (XGetWindowProperty(dpy, w, wm_state, 0, 0, False, AnyPropertyType, &type, &format, &count, &after,
                           &state) == Success && state) XFree(state);
    if (type != None) return w;
    Window root, parent, *children = NULL, found = 0;
    unsigned int n = 0;
    if (XQueryTree(dpy, w, &root, &parent, &children, &n))
        for (unsigned int i = n; i-- > 0 && !found;) found = client_window(children[i], wm_state);
    if (children) XFree(children);
    return found;
}

int EnumWindows(enum_proc callback, void *lparam) {
    Window root, parent, *children = NULL, *copy = NULL;
    unsigned int n = 0;
    pthread_mutex_lock(&lock);
    int ok = open_display() && XQueryTree(dpy, DefaultRootWindow(dpy), &root, &parent, &children, &n);
    if (ok && n && (copy = malloc(n * sizeof(Window)))) {
        Atom wm_state = XInternAtom(dpy, "WM_STATE", False);
        /* Under a window manager a child of the root is the frame: the application's window is within it. */
        for (unsigned int i = 0; i < n; i++) {
            Window client = client_window(children[i], wm_state);
            copy[i] = client ? client : children[i];
        }
    }
    if (children) XFree(children);
    pthread_mutex_unlock(&lock);
    /* Top-most first, as Windows lists them; the callback runs without the lock held. */
    for (unsigned int i = n; copy && i-- > 0;)
        if (!callback((void *)copy[i], lparam)) break;
    free(copy);
    return ok;
}

static int utf8_to_utf16(const unsigned char *s, unsigned short *out, int max) {
    int n = 0;
    while (*s && n < max - 1) {
        unsigned int c = *s++, extra = c >= 0xF0 ? 3 : c >= 0xE0 ? 2 : c >= 0xC0 ? 1 : 0;
        if (extra) c &= 0x3F >> extra;
        for (; extra && (*s & 0xC0) == 0x80; extra--) c = (c << 6) | (*s++ & 0x3F);
        if (c >= 0x10000) {
            if (n + 2 >= max) break;
            c -= 0x10000;
            out[n++] = 0xD800 | (c >> 10);
            c = 0xDC00 | (c & 0x3FF);
        }
        out[n++] = c;
    }
    out[n] = 0;
    return n;
}

int GetWindowTextW(void *hwnd, unsigned short *text, int max) {
    if (max <= 0) return 0;
    text[0] = 0;
    pthread_mutex_lock(&lock);
    int n = 0;
    if (open_display()) {
        Atom type, name = XInternAtom(dpy, "_NET_WM_NAME", False);
        int format;
        unsigned long count, after;
        unsigned char *title = NULL;
        char *plain = NULL;
        if (XGetWindowProperty(dpy, (Window)hwnd, name, 0, 1024, False, XInternAtom(dpy, "UTF8_STRING", False),
                               &type, &format, &count, &after, &title) == Success && title && format == 8 && count)
            n = utf8_to_utf16(title, text, max);
        else if (XFetchName(dpy, (Window)hwnd, &plain) && plain)
            for (; plain[n] && n < max - 1; n++) text[n] = (unsigned char)plain[n];
        text[n] = 0;
        if (title) XFree(title);
        if (plain) XFree(plain);
    }
    pthread_mutex_unlock(&lock);
    return n;
}

int IsWindowVisible(void *hwnd) {
    XWindowAttributes a;
    pthread_mutex_lock(&lock);
    int visible = open_display() && XGetWindowAttributes(dpy, (Window)hwnd, &a) && a.map_state == IsViewable;
    pthread_mutex_unlock(&lock);
    return visible;
}

int IsIconic(void *hwnd) {
    Atom type, wm_state;
    int format, iconic = 0;
    unsigned long count, after;
    unsigned char *state = NULL;
    pthread_mutex_lock(&lock);
    if (open_display() && (wm_state = XInternAtom(dpy, "WM_STATE", False)) &&
        XGetWindowProperty(dpy, (Window)hwnd, wm_state, 0, 2, False, wm_state, &type, &format, &count, &after,
                           &state) == Success && state && format == 32 && count > 0)
        iconic = ((long *)state)[0] == IconicState;
    if (state) XFree(state);
    pthread_mutex_unlock(&lock);
    return iconic;
}

int GetWindowRect(void *hwnd, rect *r) {
    XWindowAttributes a;
    Window child;
    int x, y;
    pthread_mutex_lock(&lock);
    int ok = open_display() && XGetWindowAttributes(dpy, (Window)hwnd, &a) &&
             XTranslateCoordinates(dpy, (Window)hwnd, a.root, 0, 0, &x, &y, &child);
    if (ok) *r = (rect){x, y, x + a.width, y + a.height};
    pthread_mutex_unlock(&lock);
    return ok;
}
