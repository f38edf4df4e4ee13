/* Stand-in for Windows' user32.dll, for running PC Sunscreen under Mono on X11.
 * Mono resolves DllImport("user32.dll") to libuser32.so next to the program.
 * Only the functions NativeMethods declares. What X11 can do is done on the
 * window's top-level X window (under Mono a form's Handle is an X window):
 * layered alpha becomes _NET_WM_WINDOW_OPACITY, WS_EX_TRANSPARENT an empty
 * input shape, HWND_TOPMOST a raise. The rest is recorded in small tables. */
#include <stdint.h>
#include <string.h>
#include <X11/Xlib.h>
#include <X11/Xatom.h>
#include <X11/extensions/shape.h>

#define WS_EX_TRANSPARENT 0x20
#define GWL_EXSTYLE (-20)
#define SWP_NOZORDER 0x4
#define MAX_ENTRIES 256

typedef struct { intptr_t hwnd; int value; } Entry;
static Entry styles[MAX_ENTRIES];
static int style_count;
typedef struct { intptr_t hwnd; int id, mods, vk; } Hotkey;
static Hotkey hotkeys[MAX_ENTRIES];
static int hotkey_count;

static Display *display;
static int ignore_error(Display *d, XErrorEvent *e) { (void)d; (void)e; return 0; }

/* Runs one X action on the top-level window of hwnd; X errors (a window
 * already gone) are ignored, and Mono's own error handler is put back. */
static void on_toplevel(intptr_t hwnd, void (*action)(Window, const void *), const void *arg)
{
    if (!display) display = XOpenDisplay(NULL);
    if (!display || !hwnd) return;
    int (*before)(Display *, XErrorEvent *) = XSetErrorHandler(ignore_error);
    Window w = (Window)hwnd, root, parent, *children;
    unsigned int n;
    while (XQueryTree(display, w, &root, &parent, &children, &n)) {
        if (children) XFree(children);
        if (parent == root || parent == 0) break;
        w = parent;
    }
    action(w, arg);
    XSync(display, False);
    XSetErrorHandler(before);
}

static void set_opacity(Window w, const void *arg)
{
    unsigned long opacity = (unsigned long)(*(const unsigned char *)arg) * 0xFFFFFFFFul / 255ul;
    XChangeProperty(display, w, XInternAtom(display, "_NET_WM_WINDOW_OPACITY", False),
                    XA_CARDINAL, 32, PropModeReplace, (unsigned char *)&opacity, 1);
}

static void set_click_through(Window w, const void *arg)
{
    if (*(const int *)arg)
        XShapeCombineRectangles(display, w, ShapeInput, 0, 0, NULL, 0, ShapeSet, Unsorted);
    else
        XShapeCombineMask(display, w, ShapeInput, 0, 0, None, ShapeSet);
}

static void raise_window(Window w, const void *arg) { (void)arg; XRaiseWindow(display, w); }

static Entry *style_of(intptr_t hwnd)
{
    for (int i = 0; i < style_count; i++)
        if (styles[i].hwnd == hwnd) return &styles[i];
    if (style_count == MAX_ENTRIES) style_count = 0;
    styles[style_count].hwnd = hwnd;
    styles[style_count].value = 0;
    return &styles[style_count++];
}

int GetWindowLong(intptr_t hwnd, int index)
{
    return index == GWL_EXSTYLE ? style_of(hwnd)->value : 0;
}

int SetWindowLong(intptr_t hwnd, int index, int value)
{
    if (index != GWL_EXSTYLE) return 0;
    Entry *e = style_of(hwnd);
    int before = e->value;
    e->value = value;
    int through = (value & WS_EX_TRANSPARENT) != 0;
    on_toplevel(hwnd, set_click_through, &through);
    return before;
}

int SetLayeredWindowAttributes(intptr_t hwnd, int key, unsigned char alpha, int flags)
{
    (void)key; (void)flags;
    on_toplevel(hwnd, set_opacity, &alpha);
    return 1;
}

int SetWindowPos(intptr_t hwnd, intptr_t after, int x, int y, int cx, int cy, int flags)
{
    (void)after; (void)x; (void)y; (void)cx; (void)cy;
    if (!(flags & SWP_NOZORDER)) on_toplevel(hwnd, raise_window, NULL);
    return 1;
}

int DestroyIcon(intptr_t icon) { (void)icon; return 1; }

intptr_t GetAncestor(intptr_t hwnd, int flags) { (void)flags; return hwnd; }

/* There are no Windows dialogs here, so no field holds a number. */
unsigned int GetDlgItemInt(intptr_t dlg, int item, int *translated, int is_signed)
{
    (void)dlg; (void)item; (void)is_signed;
    if (translated) *translated = 0;
    return 0;
}

int RegisterHotKey(intptr_t hwnd, int id, int mods, int vk)
{
    for (int i = 0; i < hotkey_count; i++)
        if (hotkeys[i].mods == mods && hotkeys[i].vk == vk) return 0;
    if (hotkey_count == MAX_ENTRIES) return 0;
    hotkeys[hotkey_count++] = (Hotkey){ hwnd, id, mods, vk };
    return 1;
}

int UnregisterHotKey(intptr_t hwnd, int id)
{
    for (int i = 0; i < hotkey_count; i++)
        if (hotkeys[i].hwnd == hwnd && hotkeys[i].id == id) {
            hotkeys[i] = hotkeys[--hotkey_count];
            return 1;
        }
    return 0;
}

/* No Windows controls receive messages here. */
intptr_t SendMessage(intptr_t hwnd, int msg, intptr_t wparam, const void *lparam)
{
    (void)hwnd; (void)msg; (void)wparam; (void)lparam;
    return 0;
}
