/* Stands in for Windows' user32.dll (window styles, parents, placement and titles, finding windows, the low-level
   keyboard hook, icons) and
   for kernel32's GetModuleHandle, under Mono on X11. Built as libuser32.dll.so, the name Mono probes beside the
   assembly for "user32.dll"; TaltetraCommon.dll.config sends kernel32's GetModuleHandle here.
   A window handle is a Mono WinForms handle (an X window); the top-level X window that carries it is the one with
   WM_PROTOCOLS. The styles set are kept on that window (_WIN32_STYLE, _WIN32_EXSTYLE) and shown the X way:
   WS_EX_TOOLWINDOW as _NET_WM_STATE_SKIP_TASKBAR/SKIP_PAGER, a style without caption or frame as undecorated.
   WH_KEYBOARD_LL grabs the keyboard; keys the hook procedure lets through go on to the focused window. */
#include <X11/Xatom.h>
#include <X11/Xlib.h>
#include <X11/Xutil.h>
#include <dlfcn.h>
#include <pthread.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <unistd.h>

#define GWL_STYLE (-16)
#define GWL_EXSTYLE (-20)
#define WS_VISIBLE 0x10000000
#define WS_CAPTION 0x00C00000
#define WS_THICKFRAME 0x00040000
#define WS_EX_TOOLWINDOW 0x00000080
#define WS_EX_APPWINDOW 0x00040000
#define WH_KEYBOARD_LL 13

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static Display *shared;
static int failed;

static int on_error(Display *d, XErrorEvent *e) { (void)d; (void)e; failed = 1; return 0; }

/* every call runs on its own connection under the lock, with X errors (a gone window) turned into a failed call */
static Display *begin(int (**previous)(Display *, XErrorEvent *))
{
    pthread_mutex_lock(&lock);
    if (!shared) shared = XOpenDisplay(NULL);
    failed = 0;
    *previous = XSetErrorHandler(on_error);
    if (!shared) { XSetErrorHandler(*previous); pthread_mutex_unlock(&lock); }
    return shared;
}

static void end(Display *d, int (*previous)(Display *, XErrorEvent *))
{
    XSync(d, False);
    XSetErrorHandler(previous);
    pthread_mutex_unlock(&lock);
}

static int has_property(Display *d, Window w, const char *name)
{
    int n = 0;
    Atom *atoms = XListProperties(d, w, &n), wanted = XInternAtom(d, name, False);
    int found = 0;
    for (int i = 0; i < n; i++) found |= atoms[i] == wanted;
    if (atoms) XFree(atoms);
    return found;
}

static Window parent_of(Display *d, Window w)
{
    Window root = 0, parent = 0, *children = NULL;
    unsigned int n = 0;
    if (!XQueryTree(d, w, &root, &parent, &children, &n)) return 0;
    if (children) XFree(children);
    return parent;
}

static Window frame(Display *d, Window w)
{
    Window root = DefaultRootWindow(d);
    for (Window at = w; at && at != root && !failed; at = parent_of(d, at))
        if (has_property(d, at, "WM_PROTOCOLS")) return at;
    return w;
}

static int read_long(Display *d, Window w, const char *name, long *value)
{
    Atom type; int format; unsigned long n, after; unsigned char *data = NULL;
    int ok = XGetWindowProperty(d, w, XInternAtom(d, name, False), 0, 1, False, XA_CARDINAL, &type, &format, &n, &after, &data) == Success && n == 1;
    if (ok) *value = *(long *)data;
    if (data) XFree(data);
    return ok;
}

static int in_state(Display *d, Window w, Atom wanted)
{
    Atom type; int format; unsigned long n = 0, after; unsigned char *data = NULL;
    int found = 0;
    if (XGetWindowProperty(d, w, XInternAtom(d, "_NET_WM_STATE", False), 0, 64, False, XA_ATOM, &type, &format, &n, &after, &data) == Success)
        for (unsigned long i = 0; i < n; i++) found |= ((Atom *)data)[i] == wanted;
    if (data) XFree(data);
    return found;
}

static long style_of(Display *d, Window w, int index)
{
    long value;
    if (read_long(d, w, index == GWL_STYLE ? "_WIN32_STYLE" : "_WIN32_EXSTYLE", &value)) return value;
    if (index == GWL_EXSTYLE)
        return in_state(d, w, XInternAtom(d, "_NET_WM_STATE_SKIP_TASKBAR", False)) ? WS_EX_TOOLWINDOW : WS_EX_APPWINDOW;
    XWindowAttributes a;
    return XGetWindowAttributes(d, w, &a) && a.map_state == IsViewable ? WS_VISIBLE | WS_CAPTION | WS_THICKFRAME : WS_CAPTION | WS_THICKFRAME;
}

intptr_t GetWindowLong(intptr_t hwnd, int index)
{
    int (*previous)(Display *, XErrorEvent *);
    Display *d = begin(&previous);
    if (!d) return 0;
    long value = (index == GWL_STYLE || index == GWL_EXSTYLE) ? style_of(d, frame(d, (Window)hwnd), index) : 0;
    end(d, previous);
    return failed ? 0 : (intptr_t)(int32_t)value;
}

int SetWindowLong(intptr_t hwnd, int index, int value)
{
    int (*previous)(Display *, XErrorEvent *);
    Display *d = begin(&previous);
    if (!d) return 0;
    Window w = frame(d, (Window)hwnd);
    long old = style_of(d, w, index), stored = value;
    if (index == GWL_STYLE || index == GWL_EXSTYLE)
        XChangeProperty(d, w, XInternAtom(d, index == GWL_STYLE ? "_WIN32_STYLE" : "_WIN32_EXSTYLE", False), XA_CARDINAL, 32, PropModeReplace, (unsigned char *)&stored, 1);
    if (index == GWL_EXSTYLE && (value & WS_EX_TOOLWINDOW)) {
        Atom skip[] = { XInternAtom(d, "_NET_WM_STATE_SKIP_TASKBAR", False), XInternAtom(d, "_NET_WM_STATE_SKIP_PAGER", False) };
        for (int i = 0; i < 2; i++)
            if (!in_state(d, w, skip[i]))
                XChangeProperty(d, w, XInternAtom(d, "_NET_WM_STATE", False), XA_ATOM, 32, PropModeAppend, (unsigned char *)&skip[i], 1);
    }
    if (index == GWL_STYLE) {
        long hints[5] = { 2, 0, (value & (WS_CAPTION | WS_THICKFRAME)) ? 1 : 0, 0, 0 };   /* MWM_HINTS_DECORATIONS */
        Atom motif = XInternAtom(d, "_MOTIF_WM_HINTS", False);
        XChangeProperty(d, w, motif, motif, 32, PropModeReplace, (unsigned char *)hints, 5);
        if (value & WS_VISIBLE) XMapWindow(d, w);
    }
    end(d, previous);
    return failed ? 0 : (int)old;
}

intptr_t SetParent(intptr_t child, intptr_t parent)
{
    int (*previous)(Display *, XErrorEvent *);
    Display *d = begin(&previous);
    if (!d) return 0;
    Window w = frame(d, (Window)child), old = parent_of(d, w);
    XReparentWindow(d, w, parent ? (Window)parent : DefaultRootWindow(d), 0, 0);
    end(d, previous);
    return failed ? 0 : (intptr_t)old;
}

int MoveWindow(intptr_t hwnd, int x, int y, int width, int height, int repaint)
{
    (void)repaint;
    int (*previous)(Display *, XErrorEvent *);
    Display *d = begin(&previous);
    if (!d) return 0;
    XMoveResizeWindow(d, frame(d, (Window)hwnd), x, y, width > 0 ? width : 1, height > 0 ? height : 1);
    end(d, previous);
    return !failed;
}

/* the title as UTF-16 (UTF-8 _NET_WM_NAME, else WM_NAME); returns its length */
static int title(intptr_t hwnd, uint16_t *out, int max)
{
    int (*previous)(Display *, XErrorEvent *);
    Display *d = begin(&previous);
    if (!d) return 0;
    Window w = frame(d, (Window)hwnd);
    Atom type; int format; unsigned long n = 0, after; unsigned char *text = NULL;
    XGetWindowProperty(d, w, XInternAtom(d, "_NET_WM_NAME", False), 0, 1024, False, XInternAtom(d, "UTF8_STRING", False), &type, &format, &n, &after, &text);
    if (!text || !n) { if (text) XFree(text); text = NULL; XGetWindowProperty(d, w, XA_WM_NAME, 0, 1024, False, AnyPropertyType, &type, &format, &n, &after, &text); }
    int length = 0;
    for (unsigned long i = 0; text && i < n; length++) {
        unsigned int c = text[i++];
        int more = c >= 0xF0 ? 3 : c >= 0xE0 ? 2 : c >= 0xC0 ? 1 : 0;
        c &= more == 3 ? 0x07 : more == 2 ? 0x0F : more == 1 ? 0x1F : 0xFF;
        while (more-- && i < n) c = (c << 6) | (text[i++] & 0x3F);
        if (out && length < max - 1) out[length] = c > 0xFFFF ? 0xFFFD : (uint16_t)c;
    }
    if (text) XFree(text);
    end(d, previous);
    if (out && max > 0) out[length < max - 1 ? length : max - 1] = 0;
    return failed ? 0 : (out && length > max - 1 ? max - 1 : length);
}

int GetWindowTextLength(intptr_t hwnd) { return title(hwnd, NULL, 0); }

int GetWindowText(intptr_t hwnd, uint16_t *text, int max) { return title(hwnd, text, max); }

/* the next child of parent (the root window when 0) after child_after (from the first when 0) whose class (WM_CLASS)
   and title (WM_NAME) are those given, NULL matching any; 0 when there is none */
intptr_t FindWindowEx(intptr_t parent, intptr_t child_after, const char *class_name, const char *window_name)
{
    int (*previous)(Display *, XErrorEvent *);
    Display *d = begin(&previous);
    if (!d) return 0;
    Window root, up, *children = NULL;
    unsigned int n = 0, i = 0;
    intptr_t found = 0;
    if (XQueryTree(d, parent ? (Window)parent : DefaultRootWindow(d), &root, &up, &children, &n)) {
        if (child_after) {
            while (i < n && children[i] != (Window)child_after) i++;
            i++;
        }
        for (; i < n && !found; i++) {
            XClassHint hint = { NULL, NULL };
            char *name = NULL;
            int ok = !class_name || (XGetClassHint(d, children[i], &hint) && hint.res_class && strcmp(hint.res_class, class_name) == 0);
            if (ok && window_name) ok = XFetchName(d, children[i], &name) && name && strcmp(name, window_name) == 0;
            if (hint.res_name) XFree(hint.res_name);
            if (hint.res_class) XFree(hint.res_class);
            if (name) XFree(name);
            if (ok) found = (intptr_t)children[i];
        }
    }
    if (children) XFree(children);
    end(d, previous);
    return found;
}

/* Mono's windows take no window messages from outside (WM_SETREDRAW and the like): 0, as Mono's own libMonoSupportW
   answers where no stand-in is found */
intptr_t SendMessage(intptr_t hwnd, uint32_t message, intptr_t wparam, intptr_t lparam)
{
    (void)hwnd; (void)message; (void)wparam; (void)lparam;
    return 0;
}

/* Mono's GetHicon makes a GDI+ image of its own (libgdiplus, which Mono's System.Drawing has loaded): freed here */
int DestroyIcon(void *icon)
{
    void *gdiplus = dlopen("libgdiplus.so.0", RTLD_LAZY | RTLD_NOLOAD);
    int (*dispose)(void *) = gdiplus ? (int (*)(void *))dlsym(gdiplus, "GdipDisposeImage") : NULL;
    return dispose && dispose(icon) == 0;
}

/* WH_KEYBOARD_LL: one keyboard grab serves the chain of hooks, the newest first; each passes a key on with
   CallNextHookEx; a key no hook blocks goes on to the focused window */
typedef intptr_t (*hook_proc)(int code, intptr_t message, void *info);

struct hook { hook_proc proc; struct hook *next; int removed; };   /* kept after removal: a running call may still pass it on */

struct kbdllhookstruct { uint32_t vkCode, scanCode, flags, time; uintptr_t extraInfo; };

static pthread_mutex_t hooks_lock = PTHREAD_MUTEX_INITIALIZER;
static struct hook *hooks;
static pthread_t grabber;
static volatile int grabbing, grabbed;

static uint32_t virtual_key(KeySym s, unsigned int keycode)
{
    if (s >= XK_a && s <= XK_z) return 'A' + (uint32_t)(s - XK_a);
    if ((s >= XK_A && s <= XK_Z) || (s >= XK_0 && s <= XK_9) || s == XK_space) return (uint32_t)s;
    if (s >= XK_F1 && s <= XK_F24) return 0x70 + (uint32_t)(s - XK_F1);
    switch (s) {
    case XK_Return: return 0x0D; case XK_Escape: return 0x1B; case XK_Tab: return 0x09; case XK_BackSpace: return 0x08;
    case XK_Delete: return 0x2E; case XK_Shift_L: return 0xA0; case XK_Shift_R: return 0xA1; case XK_Control_L: return 0xA2;
    case XK_Control_R: return 0xA3; case XK_Alt_L: return 0xA4; case XK_Alt_R: return 0xA5; case XK_Super_L: return 0x5B;
    case XK_Super_R: return 0x5C; case XK_Left: return 0x25; case XK_Up: return 0x26; case XK_Right: return 0x27; case XK_Down: return 0x28;
    }
    return keycode;
}

static struct hook *live(struct hook *h)
{
    while (h && h->removed) h = h->next;
    return h;
}

static intptr_t pass_on(struct hook *from, int code, intptr_t message, void *info)
{
    pthread_mutex_lock(&hooks_lock);
    struct hook *h = live(from);
    pthread_mutex_unlock(&hooks_lock);
    return h ? h->proc(code, message, info) : 0;
}

static void *watch_keys(void *argument)
{
    (void)argument;
    Display *d = XOpenDisplay(NULL);
    for (int tries = 0; d && tries < 100 && !grabbed; tries++) {
        grabbed = XGrabKeyboard(d, DefaultRootWindow(d), False, GrabModeAsync, GrabModeAsync, CurrentTime) == GrabSuccess;
        if (!grabbed) usleep(10000);
    }
    if (!grabbed) grabbed = -1;
    while (grabbing && grabbed > 0) {
        if (!XPending(d)) { usleep(5000); continue; }
        XEvent e;
        XNextEvent(d, &e);
        if (e.type != KeyPress && e.type != KeyRelease) continue;
        struct kbdllhookstruct info = { virtual_key(XLookupKeysym(&e.xkey, 0), e.xkey.keycode), e.xkey.keycode, e.type == KeyRelease ? 0x80 : 0, (uint32_t)e.xkey.time, 0 };
        if (pass_on(hooks, 0, e.type == KeyPress ? 0x0100 : 0x0101, &info) == 0) {
            Window focus; int revert;
            XGetInputFocus(d, &focus, &revert);
            if (focus != None && focus != PointerRoot) { e.xkey.window = focus; XSendEvent(d, focus, True, e.type == KeyPress ? KeyPressMask : KeyReleaseMask, &e); }
        }
    }
    if (d) { XUngrabKeyboard(d, CurrentTime); XCloseDisplay(d); }
    return NULL;
}

static void stop_grab(void)
{
    grabbing = 0;
    pthread_join(grabber, NULL);
    grabbed = 0;
}

intptr_t SetWindowsHookEx(int id, hook_proc proc, intptr_t module, uint32_t thread)
{
    (void)module; (void)thread;
    if (id != WH_KEYBOARD_LL || !proc) return 0;
    pthread_mutex_lock(&hooks_lock);
    if (!grabbing) {
        grabbing = 1;
        pthread_create(&grabber, NULL, watch_keys, NULL);
        while (!grabbed) usleep(1000);
        if (grabbed < 0) { stop_grab(); pthread_mutex_unlock(&hooks_lock); return 0; }
    }
    struct hook *h = calloc(1, sizeof *h);
    h->proc = proc;
    h->next = hooks;
    hooks = h;
    pthread_mutex_unlock(&hooks_lock);
    return (intptr_t)h;
}

int UnhookWindowsHookEx(intptr_t hook)
{
    struct hook *h = (struct hook *)hook;
    if (!h || h->removed) return 0;
    pthread_mutex_lock(&hooks_lock);
    h->removed = 1;
    int last = live(hooks) == NULL;
    if (last) hooks = NULL;
    pthread_mutex_unlock(&hooks_lock);
    if (last && grabbing) stop_grab();
    return 1;
}

intptr_t CallNextHookEx(intptr_t hook, int code, intptr_t message, void *info)
{
    return hook ? pass_on(((struct hook *)hook)->next, code, message, info) : 0;
}

/* kernel32: the program itself for no name or its own name, else a library already loaded */
intptr_t GetModuleHandle(const uint16_t *name)
{
    char path[4096] = "", wanted[512] = "";
    for (int i = 0; name && name[i] && i < 511; i++) wanted[i] = (char)name[i];
    ssize_t n = readlink("/proc/self/exe", path, sizeof path - 1);
    if (n > 0) path[n] = 0;
    const char *self = strrchr(path, '/');
    if (!*wanted || (self && strcmp(self + 1, wanted) == 0)) return (intptr_t)dlopen(NULL, RTLD_LAZY);
    return (intptr_t)dlopen(wanted, RTLD_LAZY | RTLD_NOLOAD);
}
