/* Stand-in for the Windows user32.dll under Mono: the window functions the suite calls to find the
 * record system's window by its title (FindWindowA, GetWindow, GetWindowText, GetActiveWindow),
 * working on the X server's real top-level windows through libX11. A window handle is the X window
 * id; the top-level windows are the root window's children (a client window inside a window
 * manager's frame stands for its frame), in Windows' order: topmost first. */
#include <X11/Xlib.h>
#include <X11/Xutil.h>
#include <X11/Xatom.h>
#include <stdlib.h>
#include <string.h>

#define GW_HWNDFIRST 0
#define GW_HWNDLAST 1
#define GW_HWNDNEXT 2
#define GW_HWNDPREV 3

static Display *dpy;

static int ignore_errors(Display *d, XErrorEvent *e) { (void)d; (void)e; return 0; }

static Display *display(void)
{
    if (!dpy) {
        dpy = XOpenDisplay(NULL);
        XSetErrorHandler(ignore_errors);
    }
    return dpy;
}

/* the title in UTF-8 (_NET_WM_NAME, else WM_NAME); 0 when the window has none */
static int title_of(Window w, char *buf, int size)
{
    Atom utf8 = XInternAtom(dpy, "UTF8_STRING", False), type;
    int format;
    unsigned long n, after;
    unsigned char *data = NULL;
    char *name = NULL;
    buf[0] = 0;
    if (XGetWindowProperty(dpy, w, XInternAtom(dpy, "_NET_WM_NAME", False), 0, 1024, False, utf8,
                           &type, &format, &n, &after, &data) == Success && data && n > 0) {
        strncpy(buf, (char *)data, size - 1);
        buf[size - 1] = 0;
    } else if (XFetchName(dpy, w, &name) && name) {
        strncpy(buf, name, size - 1);
        buf[size - 1] = 0;
        XFree(name);
    }
    if (data) XFree(data);
    return (int)strlen(buf);
}

/* the window that carries a frame's title: the frame itself, or its first named child */
static Window client_of(Window w)
{
    char t[8];
    Window root, parent, *kids = NULL;
    unsigned int n, i;
    Window found = w;
    if (title_of(w, t, sizeof t) > 0) return w;
    if (XQueryTree(dpy, w, &root, &parent, &kids, &n)) {
        for (i = 0; i < n; i++) if (title_of(kids[i], t, sizeof t) > 0) { found = kids[i]; break; }
        if (kids) XFree(kids);
    }
    return found;
}

/* the top-level windows, topmost first; the caller frees the list */
static Window *toplevels(unsigned int *count)
{
    Window root, parent, *kids = NULL, *list;
    unsigned int n, i;
    *count = 0;
    if (!display()) return NULL;
    if (!XQueryTree(dpy, DefaultRootWindow(dpy), &root, &parent, &kids, &n) || n == 0) return NULL;
    list = malloc(n * sizeof(Window));
    for (i = 0; i < n; i++) list[i] = client_of(kids[n - 1 - i]);   /* X lists bottom first */
    XFree(kids);
    *count = n;
    return list;
}

static int class_is(Window w, const char *cls)
{
    XClassHint hint;
    int same = 0;
    if (XGetClassHint(dpy, w, &hint)) {
        same = (hint.res_class && strcmp(hint.res_class, cls) == 0) || (hint.res_name && strcmp(hint.res_name, cls) == 0);
        if (hint.res_class) XFree(hint.res_class);
        if (hint.res_name) XFree(hint.res_name);
    }
    return same;
}

/* class and title both NULL: the first top-level window; otherwise the first that fits both given */
unsigned long FindWindowA(const char *cls, const char *title)
{
    unsigned int n, i;
    Window *list = toplevels(&n), found = 0;
    char buf[1024];
    for (i = 0; i < n && !found; i++) {
        if (cls && !class_is(list[i], cls)) continue;
        if (title && (title_of(list[i], buf, sizeof buf), strcmp(buf, title) != 0)) continue;
        found = list[i];
    }
    free(list);
    return found;
}

unsigned long GetWindow(unsigned long hwnd, int cmd)
{
    unsigned int n, i;
    Window *list = toplevels(&n), found = 0;
    if (n == 0) { free(list); return 0; }
    if (cmd == GW_HWNDFIRST) found = list[0];
    else if (cmd == GW_HWNDLAST) found = list[n - 1];
    else {
        for (i = 0; i < n; i++) {
            if (list[i] != hwnd) continue;
            if (cmd == GW_HWNDNEXT && i + 1 < n) found = list[i + 1];
            if (cmd == GW_HWNDPREV && i > 0) found = list[i - 1];
            break;
        }
    }
    free(list);
    return found;
}

int GetWindowText(unsigned long hwnd, char *buf, int size)
{
    if (!buf || size <= 0) return 0;
    buf[0] = 0;
    if (!hwnd || !display()) return 0;
    return title_of((Window)hwnd, buf, size);
}

int GetWindowTextA(unsigned long hwnd, char *buf, int size) { return GetWindowText(hwnd, buf, size); }

/* the top-level window that holds the input focus */
unsigned long GetActiveWindow(void)
{
    Window focus, root, parent, *kids = NULL;
    unsigned int n;
    int revert;
    if (!display()) return 0;
    XGetInputFocus(dpy, &focus, &revert);
    if (focus == None || focus == PointerRoot) return 0;
    for (;;) {
        if (!XQueryTree(dpy, focus, &root, &parent, &kids, &n)) return 0;
        if (kids) XFree(kids);
        if (parent == root || parent == None) return client_of(focus);
        focus = parent;
    }
}
