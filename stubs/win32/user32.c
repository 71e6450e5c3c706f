/* Stand-in for user32.dll on Linux (libuser32.so), not the Windows library: only the functions the
 * program calls. Window long values are kept per window. The low-level keyboard hook
 * (WH_KEYBOARD_LL) is fed by a thread that reads XInput2 raw key events from $DISPLAY; as on
 * Windows, the newest hook is called, with Windows virtual-key codes and WM_KEYDOWN / WM_KEYUP
 * (WM_SYSKEYDOWN / WM_SYSKEYUP for Alt itself), on the thread that installed it: the key is
 * handed over with Control.BeginInvoke on a control made on that thread, through Mono's embedding
 * API, which also lets ShowWindow maximize a form. */
#include <dlfcn.h>
#include <poll.h>
#include <pthread.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <X11/Xlib.h>
#include <X11/XKBlib.h>
#include <X11/keysym.h>
#include <X11/extensions/XInput2.h>

typedef intptr_t (*HOOKPROC)(int nCode, intptr_t wParam, void *lParam);
typedef struct { uint32_t vkCode, scanCode, flags, time; uintptr_t dwExtraInfo; } KBDLLHOOKSTRUCT;
/* A hook, with its thread's AppDomain, a control made on that thread and the delegate that runs
 * dispatch there (both as GC handles). */
typedef struct hook { HOOKPROC proc; struct hook *prev; void *domain; uint32_t control, dispatcher; } hook;

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static hook *newest;
static int reader_started, reader_ready;
static pthread_cond_t ready_cond = PTHREAD_COND_INITIALIZER;

/* Keys waiting for the hook's thread. */
#define MAXKEYS 64
static struct { intptr_t msg; KBDLLHOOKSTRUCT k; } pending[MAXKEYS];
static int npending;

/* Mono's embedding API, from the running mono process. */
static void *(*m_domain_get)(void), *(*m_thread_attach)(void *), *(*m_image_loaded)(const char *);
static int (*m_domain_set)(void *, int);
static void *(*m_root_domain)(void);
static void *(*m_enter_safe)(void *), (*m_exit_safe)(void *, void *);
static int (*m_shutting_down)(void);
static void *(*m_class)(void *, const char *, const char *), *(*m_method)(void *, const char *, int);
static void *(*m_invoke)(void *, void *, void **, void **), *(*m_object_new)(void *, void *);
static void (*m_object_init)(void *);
static void *(*m_class_type)(void *), *(*m_type_object)(void *, void *), *(*m_corlib)(void);
static uint32_t (*m_handle_new)(void *, int);
static void *(*m_handle_target)(uint32_t);
static void *control_class, *form_class, *begin_invoke, *invoker, *to_delegate;

#define MONO(f, name) (*(void **)&f = dlsym(RTLD_DEFAULT, name))

/* The hook whose procedure runs now on this thread: CallNextHookEx goes on from it. */
static __thread hook *calling;

/* Runs on the hook's thread: each waiting key goes to the newest hook. */
static void dispatch(void)
{
    for (;;) {
        pthread_mutex_lock(&lock);
        hook *first = newest;
        if (!npending) { pthread_mutex_unlock(&lock); return; }
        intptr_t msg = pending[0].msg;
        KBDLLHOOKSTRUCT k = pending[0].k;
        memmove(pending, pending + 1, (size_t)--npending * sizeof pending[0]);
        pthread_mutex_unlock(&lock);
        if (first) {
            calling = first;
            first->proc(0, msg, &k);
            calling = NULL;
        }
    }
}

/* Finds Mono's embedding API and the Windows Forms members used here, once. */
static int mono_api(void)
{
    if (control_class) return 1;
    if (!MONO(m_domain_get, "mono_domain_get") || !MONO(m_domain_set, "mono_domain_set") ||
        !MONO(m_root_domain, "mono_get_root_domain") ||
        !MONO(m_thread_attach, "mono_thread_attach") ||
        !MONO(m_shutting_down, "mono_runtime_is_shutting_down") ||
        !MONO(m_enter_safe, "mono_threads_enter_gc_safe_region_unbalanced") ||
        !MONO(m_exit_safe, "mono_threads_exit_gc_safe_region_unbalanced") ||
        !MONO(m_image_loaded, "mono_image_loaded") || !MONO(m_class, "mono_class_from_name") ||
        !MONO(m_method, "mono_class_get_method_from_name") || !MONO(m_invoke, "mono_runtime_invoke") ||
        !MONO(m_object_new, "mono_object_new") || !MONO(m_object_init, "mono_runtime_object_init") ||
        !MONO(m_class_type, "mono_class_get_type") || !MONO(m_type_object, "mono_type_get_object") ||
        !MONO(m_corlib, "mono_get_corlib") || !MONO(m_handle_new, "mono_gchandle_new") ||
        !MONO(m_handle_target, "mono_gchandle_get_target"))
        return 0;
    void *forms = m_image_loaded("System.Windows.Forms");
    if (!forms) return 0;
    to_delegate = m_method(m_class(m_corlib(), "System.Runtime.InteropServices", "Marshal"), "GetDelegateForFunctionPointer", 2);
    invoker = m_class(forms, "System.Windows.Forms", "MethodInvoker");
    form_class = m_class(forms, "System.Windows.Forms", "Form");
    control_class = m_class(forms, "System.Windows.Forms", "Control");
    begin_invoke = m_method(control_class, "BeginInvoke", 1);
    return 1;
}

/* Called on the installing thread: makes the control and the delegate there. */
static void make_control(hook *h)
{
    void *exc = NULL;
    if (!mono_api()) return;
    void (*fp)(void) = dispatch;
    void *args[2] = { &fp, m_type_object(m_domain_get(), m_class_type(invoker)) };
    void *delegate = m_invoke(to_delegate, NULL, args, &exc);
    void *control = m_object_new(m_domain_get(), control_class);
    m_object_init(control);
    m_invoke(m_method(control_class, "get_Handle", 0), control, NULL, &exc);
    if (exc || !delegate) return;
    h->domain = m_domain_get();
    h->dispatcher = m_handle_new(delegate, 0);
    h->control = m_handle_new(control, 0);
}

#define MAXWIN 256
static intptr_t win[MAXWIN];
static int32_t winval[MAXWIN][2];

static int32_t *slot(intptr_t hwnd, int index)
{
    int col = index == -16 ? 0 : 1, i, free_i = -1;
    for (i = 0; i < MAXWIN; i++) {
        if (win[i] == hwnd) return &winval[i][col];
        if (!win[i] && free_i < 0) free_i = i;
    }
    if (free_i < 0) free_i = (int)(hwnd % MAXWIN);
    win[free_i] = hwnd;
    winval[free_i][0] = 0x16CF0000; /* WS_OVERLAPPEDWINDOW | WS_VISIBLE | WS_CLIPCHILDREN */
    winval[free_i][1] = 0;
    return &winval[free_i][col];
}

int32_t GetWindowLong(intptr_t hwnd, int index)
{
    pthread_mutex_lock(&lock);
    int32_t v = *slot(hwnd, index);
    pthread_mutex_unlock(&lock);
    return v;
}

int32_t SetWindowLong(intptr_t hwnd, int index, int32_t value)
{
    pthread_mutex_lock(&lock);
    int32_t *p = slot(hwnd, index), old = *p;
    *p = value;
    pthread_mutex_unlock(&lock);
    return old;
}

/* SW_MAXIMIZE maximizes the form that owns the window; other commands only answer success. */
int ShowWindow(intptr_t hwnd, int cmd)
{
    if (cmd == 3 && mono_api()) {
        void *args[1] = { &hwnd }, *exc = NULL;
        void *form = m_invoke(m_method(control_class, "FromHandle", 1), NULL, args, &exc);
        int32_t maximized = 2; /* FormWindowState.Maximized */
        args[0] = &maximized;
        if (form && !exc) m_invoke(m_method(form_class, "set_WindowState", 1), form, args, &exc);
    }
    return 1;
}

static uint32_t virtual_key(KeySym s)
{
    if (s >= XK_a && s <= XK_z) return (uint32_t)('A' + (s - XK_a));
    if (s >= XK_A && s <= XK_Z) return (uint32_t)s;
    if (s >= XK_0 && s <= XK_9) return (uint32_t)s;
    if (s >= XK_F1 && s <= XK_F12) return 0x70 + (uint32_t)(s - XK_F1);
    switch (s) {
    case XK_Alt_L: return 0xA4;
    case XK_Alt_R: case XK_ISO_Level3_Shift: return 0xA5;
    case XK_Shift_L: return 0xA0;
    case XK_Shift_R: return 0xA1;
    case XK_Control_L: return 0xA2;
    case XK_Control_R: return 0xA3;
    case XK_Tab: case XK_ISO_Left_Tab: return 0x09;
    case XK_Return: case XK_KP_Enter: return 0x0D;
    case XK_Escape: return 0x1B;
    case XK_BackSpace: return 0x08;
    case XK_space: return 0x20;
    case XK_Left: return 0x25;
    case XK_Up: return 0x26;
    case XK_Right: return 0x27;
    case XK_Down: return 0x28;
    case XK_Prior: return 0x21;
    case XK_Next: return 0x22;
    case XK_End: return 0x23;
    case XK_Home: return 0x24;
    case XK_Insert: return 0x2D;
    case XK_Delete: return 0x2E;
    }
    return 0;
}

/* The hook is in place only once the reader listens, so no key pressed after it is lost. */
static void set_ready(void)
{
    pthread_mutex_lock(&lock);
    reader_ready = 1;
    pthread_cond_broadcast(&ready_cond);
    pthread_mutex_unlock(&lock);
}

static void *reader(void *arg)
{
    (void)arg;
    /* Attached to Mono until the program ends, as a background thread, and
     * marked safe for the collector while it waits on X. */
    void *stack, *cookie = NULL;
    if (control_class) {
        m_thread_attach(m_root_domain());
        void *thread_class = m_class(m_corlib(), "System.Threading", "Thread"), *yes_arg[1];
        char yes = 1;
        void *self = m_invoke(m_method(thread_class, "get_CurrentThread", 0), NULL, NULL, NULL);
        yes_arg[0] = &yes;
        m_invoke(m_method(thread_class, "set_IsBackground", 1), self, yes_arg, NULL);
        cookie = m_enter_safe(&stack);
    }
    Display *dpy = XOpenDisplay(NULL);
    int opcode, ev, err, major = 2, minor = 0;
    if (!dpy || !XQueryExtension(dpy, "XInputExtension", &opcode, &ev, &err) ||
        XIQueryVersion(dpy, &major, &minor) != Success) {
        set_ready();
        return NULL;
    }
    unsigned char bits[XIMaskLen(XI_LASTEVENT)] = {0};
    XIEventMask mask = { XIAllMasterDevices, sizeof bits, bits };
    XISetMask(bits, XI_RawKeyPress);
    XISetMask(bits, XI_RawKeyRelease);
    XISelectEvents(dpy, DefaultRootWindow(dpy), &mask, 1);
    XSync(dpy, False);
    set_ready();
    for (;;) {
        XEvent e;
        /* Waits on X a little at a time, and ends when the program does: Mono waits at exit for
         * every thread attached to it. */
        while (!XPending(dpy)) {
            struct pollfd fd = { ConnectionNumber(dpy), POLLIN, 0 };
            poll(&fd, 1, 200);
            if (control_class && m_shutting_down()) {
                m_exit_safe(cookie, &stack);
                return NULL;
            }
        }
        XNextEvent(dpy, &e);
        if (e.xcookie.type != GenericEvent || e.xcookie.extension != opcode || !XGetEventData(dpy, &e.xcookie))
            continue;
        XIRawEvent *raw = e.xcookie.data;
        KeySym sym = XkbKeycodeToKeysym(dpy, (KeyCode)raw->detail, 0, 0);
        KBDLLHOOKSTRUCT k = { virtual_key(sym), (uint32_t)raw->detail, 0, (uint32_t)raw->time, 0 };
        intptr_t msg = (raw->evtype == XI_RawKeyPress ? 0x100 : 0x101) + (k.vkCode == 0xA4 || k.vkCode == 0xA5 ? 4 : 0);
        XFreeEventData(dpy, &e.xcookie);
        pthread_mutex_lock(&lock);
        hook to = newest && k.vkCode && npending < MAXKEYS ? *newest : (hook){0};
        if (to.control) { pending[npending].msg = msg; pending[npending++].k = k; }
        pthread_mutex_unlock(&lock);
        if (to.control) {
            void *exc = NULL, *args[1];
            m_exit_safe(cookie, &stack);
            m_domain_set(to.domain, 0);
            args[0] = m_handle_target(to.dispatcher);
            m_invoke(begin_invoke, m_handle_target(to.control), args, &exc);
            m_domain_set(m_root_domain(), 0); /* never held in a domain that may be unloaded */
            cookie = m_enter_safe(&stack);
        }
    }
    return NULL;
}

void *SetWindowsHookEx(int idHook, HOOKPROC proc, void *hMod, uint32_t threadId)
{
    (void)hMod; (void)threadId;
    if (idHook != 13 || !proc) return NULL; /* WH_KEYBOARD_LL only */
    hook *h = calloc(1, sizeof *h);
    make_control(h);
    pthread_mutex_lock(&lock);
    h->proc = proc;
    h->prev = newest;
    newest = h;
    if (!reader_started) {
        pthread_t t;
        reader_started = pthread_create(&t, NULL, reader, NULL) == 0;
        if (reader_started) pthread_detach(t);
        while (reader_started && !reader_ready) pthread_cond_wait(&ready_cond, &lock);
    }
    pthread_mutex_unlock(&lock);
    return h;
}

int UnhookWindowsHookEx(void *hhk)
{
    int found = 0;
    pthread_mutex_lock(&lock);
    for (hook **p = &newest; *p; p = &(*p)->prev)
        if (*p == hhk) { *p = ((hook *)hhk)->prev; found = 1; break; }
    pthread_mutex_unlock(&lock);
    /* The hook is not freed: a reader that took its procedure just before may still hold it. */
    return found;
}

/* As on Windows, hhk is not used: the key goes on to the hook installed before the one being
 * called, so a procedure installed twice is not called over and over. */
intptr_t CallNextHookEx(void *hhk, int nCode, intptr_t wParam, void *lParam)
{
    (void)hhk;
    hook *next = NULL, *self = calling;
    pthread_mutex_lock(&lock);
    for (hook *h = newest; h; h = h->prev)
        if (h == self) { next = h->prev; break; }
    pthread_mutex_unlock(&lock);
    if (!next) return 0;
    calling = next;
    intptr_t r = next->proc(nCode, wParam, lParam);
    calling = self;
    return r;
}
