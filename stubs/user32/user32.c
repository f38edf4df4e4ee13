/* Stand-in for Windows' user32.dll, for running PC Sunscreen under Mono on X11.
 * Mono resolves DllImport("user32.dll") to libuser32.so next to the program.
 * Only the functions NativeMethods declares. What X11 can do is done on the
 * window's X windows (under Mono a form's Handle is an X window): layered
 * alpha becomes _NET_WM_WINDOW_OPACITY and HWND_TOPMOST a raise of the
 * top-level one, WS_EX_TRANSPARENT an empty input shape on it and on every
 * window up to it. A registered hotkey is grabbed on the root window by a
 * thread with an X connection of its own, which posts WM_HOTKEY to its hwnd
 * the way Mono's X11 driver posts its own messages. The rest is recorded in
 * small tables. */
#include <poll.h>
#include <pthread.h>
#include <stdint.h>
#include <string.h>
#include <unistd.h>
#include <X11/Xlib.h>
#include <X11/Xatom.h>
#include <X11/extensions/shape.h>

#define WS_EX_TRANSPARENT 0x20
#define GWL_EXSTYLE (-20)
#define SWP_NOZORDER 0x4
#define WM_HOTKEY 0x312
#define MAX_ENTRIES 256

typedef struct { intptr_t hwnd; int value; } Entry;
static Entry styles[MAX_ENTRIES];
static int style_count;
typedef struct { intptr_t hwnd; int id, mods, vk; } Hotkey;
static Hotkey hotkeys[MAX_ENTRIES];
static int hotkey_count;
static pthread_mutex_t hotkey_lock = PTHREAD_MUTEX_INITIALIZER;
static int hotkey_wake[2] = { -1, -1 };

static Display *display;
static int ignore_error(Display *d, XErrorEvent *e) { (void)d; (void)e; return 0; }

/* Runs one X action on the top-level window of hwnd, and with every also on
 * hwnd's window and each one between; X errors (a window already gone) are
 * ignored, and Mono's own error handler is put back. */
static void on_toplevel(intptr_t hwnd, void (*action)(Window, const void *), const void *arg, int every)
{
    if (!display) display = XOpenDisplay(NULL);
    if (!display || !hwnd) return;
    int (*before)(Display *, XErrorEvent *) = XSetErrorHandler(ignore_error);
    Window w = (Window)hwnd, root, parent, *children;
    unsigned int n;
    while (XQueryTree(display, w, &root, &parent, &children, &n)) {
        if (children) XFree(children);
        if (parent == root || parent == 0) break;
        if (every) action(w, arg);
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

/* A window manager may put the window into a frame after the style was set,
 * so SetWindowPos applies it again. */
static void apply_click_through(intptr_t hwnd)
{
    int through = (style_of(hwnd)->value & WS_EX_TRANSPARENT) != 0;
    on_toplevel(hwnd, set_click_through, &through, 1);
}

int SetWindowLong(intptr_t hwnd, int index, int value)
{
    if (index != GWL_EXSTYLE) return 0;
    Entry *e = style_of(hwnd);
    int before = e->value;
    e->value = value;
    apply_click_through(hwnd);
    return before;
}

int SetLayeredWindowAttributes(intptr_t hwnd, int key, unsigned char alpha, int flags)
{
    (void)key; (void)flags;
    on_toplevel(hwnd, set_opacity, &alpha, 0);
    return 1;
}

int SetWindowPos(intptr_t hwnd, intptr_t after, int x, int y, int cx, int cy, int flags)
{
    (void)after; (void)x; (void)y; (void)cx; (void)cy;
    if (!(flags & SWP_NOZORDER)) on_toplevel(hwnd, raise_window, NULL, 0);
    apply_click_through(hwnd);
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

/* MOD_ALT, MOD_CONTROL, MOD_SHIFT and MOD_WIN as X modifier masks. */
static unsigned int x_mods(int mods)
{
    return (mods & 1 ? Mod1Mask : 0) | (mods & 2 ? ControlMask : 0) |
           (mods & 4 ? ShiftMask : 0) | (mods & 8 ? Mod4Mask : 0);
}

/* A letter's virtual key is its capital; its keysym is the small letter. */
static KeyCode x_key(Display *d, int vk)
{
    return XKeysymToKeycode(d, vk >= 'A' && vk <= 'Z' ? vk + 32 : vk);
}

/* Caps Lock and Num Lock (Mod2) don't stop a hotkey. */
static const unsigned int lock_masks[] = { 0, LockMask, Mod2Mask, LockMask | Mod2Mask };

static void grab_hotkeys(Display *d, Window root)
{
    XUngrabKey(d, AnyKey, AnyModifier, root);
    pthread_mutex_lock(&hotkey_lock);
    for (int i = 0; i < hotkey_count; i++)
        for (int l = 0; l < 4; l++)
            XGrabKey(d, x_key(d, hotkeys[i].vk), x_mods(hotkeys[i].mods) | lock_masks[l], root,
                     False, GrabModeAsync, GrabModeAsync);
    pthread_mutex_unlock(&hotkey_lock);
    XFlush(d);
}

static void post_hotkey(Display *d, Atom post, const XKeyEvent *key)
{
    pthread_mutex_lock(&hotkey_lock);
    for (int i = 0; i < hotkey_count; i++) {
        Hotkey h = hotkeys[i];
        if (key->keycode != x_key(d, h.vk) || (key->state & ~(LockMask | Mod2Mask)) != x_mods(h.mods)) continue;
        XEvent e = { 0 };
        e.xclient.type = ClientMessage;
        e.xclient.window = (Window)h.hwnd;
        e.xclient.message_type = post;
        e.xclient.format = 32;
        e.xclient.data.l[0] = h.hwnd;
        e.xclient.data.l[1] = WM_HOTKEY;
        e.xclient.data.l[2] = h.id;
        e.xclient.data.l[3] = h.mods | h.vk << 16;
        XSendEvent(d, (Window)h.hwnd, False, NoEventMask, &e);
    }
    pthread_mutex_unlock(&hotkey_lock);
    XFlush(d);
}

/* Keeps the root window's key grabs in step with the table (a byte on the
 * wake pipe says it changed) and posts each grabbed key press. */
static void *serve_hotkeys(void *unused)
{
    (void)unused;
    Display *d = XOpenDisplay(NULL);
    if (!d) return NULL;
    Window root = DefaultRootWindow(d);
    Atom post = XInternAtom(d, "_SWF_PostMessageAtom", False);
    struct pollfd fds[2] = { { ConnectionNumber(d), POLLIN, 0 }, { hotkey_wake[0], POLLIN, POLLIN } };
    for (;;) {
        char drain[64];
        if (fds[1].revents && read(hotkey_wake[0], drain, sizeof drain) > 0) grab_hotkeys(d, root);
        while (XPending(d)) {
            XEvent e;
            XNextEvent(d, &e);
            if (e.type == KeyPress) post_hotkey(d, post, &e.xkey);
        }
        poll(fds, 2, -1);
    }
}

static void hotkeys_changed(void)
{
    if (hotkey_wake[0] < 0) {
        pthread_t thread;
        if (pipe(hotkey_wake) != 0) return;
        pthread_create(&thread, NULL, serve_hotkeys, NULL);
        pthread_detach(thread);
    }
    write(hotkey_wake[1], "", 1);
}

int RegisterHotKey(intptr_t hwnd, int id, int mods, int vk)
{
    pthread_mutex_lock(&hotkey_lock);
    int ok = hotkey_count < MAX_ENTRIES;
    for (int i = 0; i < hotkey_count; i++)
        if (hotkeys[i].mods == mods && hotkeys[i].vk == vk) ok = 0;
    if (ok) hotkeys[hotkey_count++] = (Hotkey){ hwnd, id, mods, vk };
    pthread_mutex_unlock(&hotkey_lock);
    if (ok) hotkeys_changed();
    return ok;
}

int UnregisterHotKey(intptr_t hwnd, int id)
{
    int found = 0;
    pthread_mutex_lock(&hotkey_lock);
    for (int i = 0; i < hotkey_count && !found; i++)
        if (hotkeys[i].hwnd == hwnd && hotkeys[i].id == id) {
            hotkeys[i] = hotkeys[--hotkey_count];
            found = 1;
        }
    pthread_mutex_unlock(&hotkey_lock);
    if (found) hotkeys_changed();
    return found;
}

/* No Windows controls receive messages here. */
intptr_t SendMessage(intptr_t hwnd, int msg, intptr_t wparam, const void *lparam)
{
    (void)hwnd; (void)msg; (void)wparam; (void)lparam;
    return 0;
}
