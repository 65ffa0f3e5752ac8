/*
 * win32stub.c - a stand-in for the few user32/kernel32 calls this program (src/) makes,
 * working on X11 and Linux for runs under Mono. A Mono dllmap (os="!windows") loads
 * libwin32stub.so in place of user32.dll and kernel32.dll.
 *
 * Window handles are X window ids: under Mono's X11 driver a WinForms handle is the X id of
 * its window. BOOL results are 4-byte ints; strings are UTF-8 char* (CharSet.Auto on Mono).
 */
#include <X11/Xlib.h>
#include <X11/Xutil.h>
#include <X11/Xatom.h>
#include <X11/keysym.h>
#include <X11/extensions/XRes.h>
#include <pthread.h>
#include <errno.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <stdint.h>
#include <unistd.h>

typedef int BOOL;

#define WM_HOTKEY 0x312
/* Failures set errno, which Marshal.GetLastWin32Error reads under Mono; a taken hotkey gives
 * the Windows code. */
#define ERROR_HOTKEY_ALREADY_REGISTERED 1409
#define MOD_ALT 1
#define MOD_CONTROL 2
#define MOD_SHIFT 4
#define MOD_WIN 8
#define SWP_NOSIZE 1
#define SWP_NOMOVE 2

/* One connection of our own, shared by the hotkey thread and the window queries. */
static Display *dpy;
static Window root;
static Atom post_atom;
static pthread_once_t init_once = PTHREAD_ONCE_INIT;
static pthread_once_t thread_once = PTHREAD_ONCE_INIT;

static void do_init(void)
{
    XInitThreads();
    dpy = XOpenDisplay(NULL);
    if (dpy) {
        root = DefaultRootWindow(dpy);
        /* Mono's X11 driver turns a ClientMessage of this type into a posted message. */
        post_atom = XInternAtom(dpy, "_SWF_PostMessageAtom", False);
    }
}

static int init(void)
{
    pthread_once(&init_once, do_init);
    return dpy != NULL;
}

/* X errors on our connection are caught while trapping; others go to the previous handler
 * (Mono's own, when WinForms is running). */
static pthread_mutex_t trap_lock = PTHREAD_MUTEX_INITIALIZER;
static int (*old_handler)(Display *, XErrorEvent *);
static int trapped_error;

static int trap_handler(Display *d, XErrorEvent *e)
{
    if (d == dpy) {
        trapped_error = e->error_code;
        return 0;
    }
    return old_handler ? old_handler(d, e) : 0;
}

static void trap_begin(void)
{
    pthread_mutex_lock(&trap_lock);
    trapped_error = 0;
    old_handler = XSetErrorHandler(trap_handler);
}

static int trap_end(void)
{
    int e;
    XSync(dpy, False);
    XSetErrorHandler(old_handler);
    e = trapped_error;
    pthread_mutex_unlock(&trap_lock);
    return e;
}

/* ---------------------------------------------------------------- hotkeys */

#define MAX_HOTKEYS 64
static struct { int used; Window hwnd; int id; KeyCode kc; unsigned mods; int fs; int vk; } hk[MAX_HOTKEYS];
static pthread_mutex_t hk_lock = PTHREAD_MUTEX_INITIALIZER;
static const unsigned lock_variants[4] = { 0, LockMask, Mod2Mask, LockMask | Mod2Mask };

static KeySym vk_to_keysym(int vk)
{
    if (vk >= 'A' && vk <= 'Z') return XK_a + (vk - 'A');
    if (vk >= '0' && vk <= '9') return XK_0 + (vk - '0');
    if (vk >= 0x70 && vk <= 0x7B) return XK_F1 + (vk - 0x70);
    switch (vk) {
    case 0x24: return XK_Home;
    case 0x23: return XK_End;
    }
    return NoSymbol;
}

static unsigned fs_to_mods(int fs)
{
    unsigned m = 0;
    if (fs & MOD_ALT) m |= Mod1Mask;
    if (fs & MOD_CONTROL) m |= ControlMask;
    if (fs & MOD_SHIFT) m |= ShiftMask;
    if (fs & MOD_WIN) m |= Mod4Mask;
    return m;
}

/* Waits for presses of grabbed keys and posts WM_HOTKEY to the registering window. */
static void *hotkey_thread(void *arg)
{
    XEvent ev, cm;
    int i;
    (void)arg;
    for (;;) {
        XNextEvent(dpy, &ev);
        if (ev.type != KeyPress)
            continue;
        pthread_mutex_lock(&hk_lock);
        for (i = 0; i < MAX_HOTKEYS; i++) {
            if (!hk[i].used || hk[i].kc != ev.xkey.keycode ||
                hk[i].mods != (ev.xkey.state & (ShiftMask | ControlMask | Mod1Mask | Mod4Mask)))
                continue;
            memset(&cm, 0, sizeof cm);
            cm.xclient.type = ClientMessage;
            cm.xclient.window = hk[i].hwnd;
            cm.xclient.message_type = post_atom;
            cm.xclient.format = 32;
            cm.xclient.data.l[0] = (long)hk[i].hwnd;
            cm.xclient.data.l[1] = WM_HOTKEY;
            cm.xclient.data.l[2] = hk[i].id;
            cm.xclient.data.l[3] = (hk[i].vk << 16) | (hk[i].fs & 0xFFFF);
            XSendEvent(dpy, hk[i].hwnd, False, NoEventMask, &cm);
            XFlush(dpy);
        }
        pthread_mutex_unlock(&hk_lock);
    }
    return NULL;
}

static void start_thread(void)
{
    pthread_t t;
    pthread_create(&t, NULL, hotkey_thread, NULL);
    pthread_detach(t);
}

static void ungrab(KeyCode kc, unsigned mods)
{
    int v;
    for (v = 0; v < 4; v++)
        XUngrabKey(dpy, kc, mods | lock_variants[v], root);
}

BOOL RegisterHotKey(Window hWnd, int id, int fsModifiers, int vk)
{
    KeyCode kc;
    unsigned mods;
    int i, v, slot = -1, err;

    if (!init()) { errno = EINVAL; return 0; }
    pthread_once(&thread_once, start_thread);
    kc = XKeysymToKeycode(dpy, vk_to_keysym(vk));
    if (!kc) { errno = EINVAL; return 0; }
    mods = fs_to_mods(fsModifiers);

    pthread_mutex_lock(&hk_lock);
    for (i = 0; i < MAX_HOTKEYS; i++) {
        if (hk[i].used && hk[i].kc == kc && hk[i].mods == mods) {
            pthread_mutex_unlock(&hk_lock);
            errno = ERROR_HOTKEY_ALREADY_REGISTERED;
            return 0;
        }
        if (!hk[i].used && slot < 0)
            slot = i;
    }
    if (slot < 0) { pthread_mutex_unlock(&hk_lock); errno = ENOMEM; return 0; }

    /* A combination grabbed by another X client fails with BadAccess. */
    trap_begin();
    for (v = 0; v < 4; v++)
        XGrabKey(dpy, kc, mods | lock_variants[v], root, False, GrabModeAsync, GrabModeAsync);
    err = trap_end();
    if (err) {
        trap_begin();
        ungrab(kc, mods);
        trap_end();
        pthread_mutex_unlock(&hk_lock);
        errno = err == BadAccess ? ERROR_HOTKEY_ALREADY_REGISTERED : EINVAL;
        return 0;
    }
    hk[slot].used = 1;
    hk[slot].hwnd = hWnd;
    hk[slot].id = id;
    hk[slot].kc = kc;
    hk[slot].mods = mods;
    hk[slot].fs = fsModifiers;
    hk[slot].vk = vk;
    pthread_mutex_unlock(&hk_lock);
    return 1;
}

BOOL UnregisterHotKey(Window hWnd, int id)
{
    int i, found = 0;
    if (!init()) { errno = EINVAL; return 0; }
    pthread_mutex_lock(&hk_lock);
    for (i = 0; i < MAX_HOTKEYS; i++) {
        if (!hk[i].used || hk[i].hwnd != hWnd || hk[i].id != id)
            continue;
        hk[i].used = 0;
        found = 1;
        trap_begin();
        ungrab(hk[i].kc, hk[i].mods);
        trap_end();
    }
    pthread_mutex_unlock(&hk_lock);
    if (!found) errno = ENOENT;
    return found;
}

/* ---------------------------------------------------------------- windows */

typedef BOOL (*EnumWindowsProc)(Window hWnd, intptr_t lParam);

/* Calls back for each top-level window, topmost first (XQueryTree lists bottom first). */
BOOL EnumWindows(EnumWindowsProc cb, intptr_t lParam)
{
    Window r, parent, *kids = NULL;
    unsigned n = 0;
    int i;
    if (!init() || !XQueryTree(dpy, root, &r, &parent, &kids, &n))
        return 0;
    for (i = (int)n - 1; i >= 0; i--)
        if (!cb(kids[i], lParam))
            break;
    if (kids) XFree(kids);
    return 1;
}

static int copy_out(char *dst, int max, const char *src)
{
    int n = (int)strlen(src);
    if (max <= 0) return 0;
    if (n > max - 1) {
        n = max - 1;
        while (n > 0 && ((unsigned char)src[n] & 0xC0) == 0x80) /* keep UTF-8 whole */
            n--;
    }
    memcpy(dst, src, n);
    dst[n] = 0;
    return n;
}

int GetClassName(Window hWnd, char *lpClassName, int nMaxCount)
{
    XClassHint ch = { NULL, NULL };
    int n = 0;
    if (!init()) return 0;
    trap_begin();
    XGetClassHint(dpy, hWnd, &ch);
    trap_end();
    if (ch.res_class) n = copy_out(lpClassName, nMaxCount, ch.res_class);
    if (ch.res_name) XFree(ch.res_name);
    if (ch.res_class) XFree(ch.res_class);
    return n;
}

typedef struct { int Left, Top, Right, Bottom; } RECT;

BOOL GetWindowRect(Window hWnd, RECT *lpRect)
{
    XWindowAttributes a;
    Window child;
    int x = 0, y = 0, ok;
    if (!init()) return 0;
    trap_begin();
    ok = XGetWindowAttributes(dpy, hWnd, &a) &&
         XTranslateCoordinates(dpy, hWnd, root, 0, 0, &x, &y, &child);
    if (trap_end() || !ok) return 0;
    lpRect->Left = x - a.border_width;
    lpRect->Top = y - a.border_width;
    lpRect->Right = lpRect->Left + a.width + 2 * a.border_width;
    lpRect->Bottom = lpRect->Top + a.height + 2 * a.border_width;
    return 1;
}

BOOL IsWindowVisible(Window hWnd)
{
    XWindowAttributes a;
    int ok;
    if (!init()) return 0;
    trap_begin();
    ok = XGetWindowAttributes(dpy, hWnd, &a);
    if (trap_end() || !ok) return 0;
    return a.map_state == IsViewable;
}

/* Minimised: WM_STATE (set by a window manager) says IconicState. */
BOOL IsIconic(Window hWnd)
{
    Atom wm_state, type;
    int format, iconic = 0;
    unsigned long count, after;
    unsigned char *data = NULL;
    if (!init()) return 0;
    wm_state = XInternAtom(dpy, "WM_STATE", False);
    trap_begin();
    if (XGetWindowProperty(dpy, hWnd, wm_state, 0, 1, False, wm_state, &type, &format, &count,
                           &after, &data) == Success && data && format == 32 && count == 1)
        iconic = *(unsigned long *)data == IconicState;
    trap_end();
    if (data) XFree(data);
    return iconic;
}

/* The title as a malloc'd UTF-8 string (_NET_WM_NAME, else WM_NAME), or NULL. */
static char *window_title(Window w)
{
    Atom type;
    int format;
    unsigned long count, after;
    unsigned char *data = NULL;
    XTextProperty tp = { NULL, 0, 0, 0 };
    char **list = NULL, *title = NULL;
    int n = 0;
    trap_begin();
    if (XGetWindowProperty(dpy, w, XInternAtom(dpy, "_NET_WM_NAME", False), 0, 65536, False,
                           XInternAtom(dpy, "UTF8_STRING", False), &type, &format, &count,
                           &after, &data) == Success && data && format == 8)
        title = strdup((char *)data);
    else if (XGetWMName(dpy, w, &tp) && tp.value &&  /* WM_NAME is Latin-1 or COMPOUND_TEXT */
             Xutf8TextPropertyToTextList(dpy, &tp, &list, &n) >= Success && n > 0)
        title = strdup(list[0]);
    trap_end();
    if (data) XFree(data);
    if (tp.value) XFree(tp.value);
    if (list) XFreeStringList(list);
    return title;
}

int GetWindowTextLength(Window hWnd)
{
    char *t;
    int n = 0;
    if (!init()) return 0;
    t = window_title(hWnd);
    if (t) n = (int)strlen(t);
    free(t);
    return n;
}

int GetWindowText(Window hWnd, char *lpString, int nMaxCount)
{
    char *t;
    int n = 0;
    if (!init()) return 0;
    t = window_title(hWnd);
    n = copy_out(lpString, nMaxCount, t ? t : "");
    free(t);
    return n;
}

/* Owning pid from the X-Resource extension (covers Mono's windows, which set no _NET_WM_PID),
 * else from _NET_WM_PID. Returns the pid as the "thread id", 0 when unknown. */
unsigned GetWindowThreadProcessId(Window hWnd, int *lpdwProcessId)
{
    XResClientIdSpec spec;
    XResClientIdValue *ids = NULL;
    long nids = 0, i;
    pid_t pid = -1;
    Atom type;
    int format;
    unsigned long count, after;
    unsigned char *data = NULL;

    if (!init()) return 0;
    spec.client = hWnd;
    spec.mask = XRES_CLIENT_ID_PID_MASK;
    trap_begin();
    if (XResQueryClientIds(dpy, 1, &spec, &nids, &ids) == Success) {
        for (i = 0; i < nids && pid < 0; i++)
            pid = XResGetClientPid(&ids[i]);
        XResClientIdsDestroy(nids, ids);
    }
    if (pid < 0 &&
        XGetWindowProperty(dpy, hWnd, XInternAtom(dpy, "_NET_WM_PID", False), 0, 1, False,
                           XA_CARDINAL, &type, &format, &count, &after, &data) == Success &&
        data && format == 32 && count == 1)
        pid = (pid_t)*(unsigned long *)data;
    trap_end();
    if (data) XFree(data);
    if (pid < 0) pid = 0;
    if (lpdwProcessId) *lpdwProcessId = pid;
    return (unsigned)pid;
}

BOOL SetWindowPos(Window hWnd, Window hWndInsertAfter, int X, int Y, int cx, int cy, int uFlags)
{
    (void)hWndInsertAfter; /* z-order is not handled */
    if (!init()) return 0;
    trap_begin();
    if (!(uFlags & SWP_NOMOVE) && !(uFlags & SWP_NOSIZE))
        XMoveResizeWindow(dpy, hWnd, X, Y, cx, cy);
    else if (!(uFlags & SWP_NOMOVE))
        XMoveWindow(dpy, hWnd, X, Y);
    else if (!(uFlags & SWP_NOSIZE))
        XResizeWindow(dpy, hWnd, cx, cy);
    XFlush(dpy);
    return trap_end() == 0;
}

/* ---------------------------------------------------------------- kernel32 */

typedef struct { uint32_t dwLowDateTime, dwHighDateTime; } FILETIME;

static void set_ft(FILETIME *ft, unsigned long long ticks, long hz)
{
    unsigned long long v = ticks * 10000000ULL / (unsigned long long)hz;
    if (!ft) return;
    ft->dwLowDateTime = (uint32_t)v;
    ft->dwHighDateTime = (uint32_t)(v >> 32);
}

/* From the first "cpu" line of /proc/stat, in 100 ns units. Windows counts idle time inside
 * kernel time. */
BOOL GetSystemTimes(FILETIME *idleTime, FILETIME *kernelTime, FILETIME *userTime)
{
    unsigned long long user = 0, nice = 0, sys = 0, idle = 0, iowait = 0, irq = 0, softirq = 0;
    long hz = sysconf(_SC_CLK_TCK);
    FILE *f = fopen("/proc/stat", "r");
    int n;
    if (!f) return 0;
    n = fscanf(f, "cpu %llu %llu %llu %llu %llu %llu %llu",
               &user, &nice, &sys, &idle, &iowait, &irq, &softirq);
    fclose(f);
    if (n < 4 || hz <= 0) return 0;
    set_ft(idleTime, idle + iowait, hz);
    set_ft(kernelTime, sys + irq + softirq + idle + iowait, hz);
    set_ft(userTime, user + nice, hz);
    return 1;
}
