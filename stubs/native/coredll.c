/* coredll: stands in for Windows CE coredll.dll, the calls the three programs import (loaded as
 * libcoredll.so for "coredll.dll"/"coredll", and through libCoredll.so for "Coredll").
 * Window messages: a MessageWindow (Microsoft.WindowsCE.Forms stand-in) registers here with
 * CeMsgWindowCreate and gets hwnd 0x40000000|pid<<8|n (X window ids are 29-bit). Each one is an entry
 * file w<hwnd> (X window of its owner control, Text) in the message folder of the unit ($CE_MSGDIR, else
 * /tmp/cemsg-<uid>-<hash of CE_ROOT>), and each process with windows listens on the Unix socket
 * p<pid> there. PostMessage/SendMessage reach the window's callback, in this or another process;
 * SendMessage waits for the result (at most SEND_WAIT ms), and a thread waiting so runs the messages
 * sent meanwhile to its own windows, as on Windows. WM_COPYDATA data is copied across. HWND_BROADCAST
 * reaches every MessageWindow. Registered message ids come from the name, the same in every process.
 * Other windows are the X display's: FindWindow finds a top-level form by its title, WM_CLOSE asks it
 * to close (WM_DELETE_WINDOW); keybd_event types through XTest into the focused window.
 * The rest answers as the real call does on success. */
#define _GNU_SOURCE
#include <X11/Xatom.h>
#include <X11/Xlib.h>
#include <X11/Xutil.h>
#include <X11/extensions/XTest.h>
#include <X11/keysym.h>
#include <ctype.h>
#include <dirent.h>
#include <dlfcn.h>
#include <errno.h>
#include <fcntl.h>
#include <limits.h>
#include <poll.h>
#include <pthread.h>
#include <signal.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/mman.h>
#include <sys/socket.h>
#include <sys/stat.h>
#include <sys/un.h>
#include <time.h>
#include <unistd.h>

#define WM_CLOSE 0x10
#define WM_COPYDATA 0x4A
#define HWND_BROADCAST 0xFFFF
#define MW 0x40000000u
#define SEND_WAIT 10000
#define PID(h) ((int)(((h) >> 8) & 0x3FFFFF))
#define ISMW(h) ((h) > 0 && (h) <= INT32_MAX && ((h) & MW))
#define PROCH 0x50000000 /* OpenProcess handles: PROCH|pid */

typedef intptr_t (*wndproc)(intptr_t hwnd, int msg, intptr_t w, intptr_t l, int sync);
typedef struct { uintptr_t dwData; uint32_t cbData; void *lpData; } COPYDATASTRUCT;
typedef struct { uint32_t hwnd, msg; int64_t w, l; int32_t sync; uint32_t cb; uint64_t data; } req_t;
struct call { uint32_t hwnd, msg; intptr_t w, l, r; int done; struct call *next; };
struct waiter { pthread_t tid; int fd[2]; struct call *q; struct waiter *next; };

static struct { wndproc cb; pthread_t owner; intptr_t xwin; char text[256]; } win[256];
static pthread_mutex_t mu = PTHREAD_MUTEX_INITIALIZER, xmu = PTHREAD_MUTEX_INITIALIZER;
static pthread_cond_t cv = PTHREAD_COND_INITIALIZER;
static pthread_once_t once = PTHREAD_ONCE_INIT;
static struct waiter *waiters;
static char dir[96]; /* fits a socket path */
static int lfd = -1;

/* ---- the message folder and its entries ---- */

static void init_dir(void)
{
    const char *d = getenv("CE_MSGDIR"), *r = getenv("CE_ROOT");
    char rp[PATH_MAX];
    uint32_t h = 2166136261u;
    if (d && *d) snprintf(dir, sizeof dir, "%s", d);
    else {
        if (r && *r && realpath(r, rp))
            for (char *p = rp; *p; p++) h = (h ^ (unsigned char)*p) * 16777619u;
        snprintf(dir, sizeof dir, "/tmp/cemsg-%u-%08x", (unsigned)getuid(), h);
    }
    mkdir(dir, 0700);
}

static uint32_t hwnd_of(int i) { return MW | (uint32_t)getpid() << 8 | i; }

static void sockpath(struct sockaddr_un *a, int pid)
{
    memset(a, 0, sizeof *a);
    a->sun_family = AF_UNIX;
    snprintf(a->sun_path, sizeof a->sun_path, "%s/p%d", dir, pid);
}

static void publish(int i) /* mu held */
{
    char p[260], t[280];
    FILE *f;
    snprintf(p, sizeof p, "%s/w%08x", dir, hwnd_of(i));
    snprintf(t, sizeof t, "%s.tmp", p);
    if (!(f = fopen(t, "w"))) return;
    fprintf(f, "%lx %s", (unsigned long)win[i].xwin, win[i].text);
    fclose(f);
    rename(t, p);
}

static int alive(int pid) { return pid == getpid() || !kill(pid, 0) || errno == EPERM; }

/* Removes the entries and socket of a process that is gone (or of this one at start: stale). */
static void prune(int pid)
{
    DIR *d = opendir(dir);
    struct dirent *e;
    unsigned h;
    char p[400];
    while (d && (e = readdir(d)))
        if (sscanf(e->d_name, "w%8x", &h) == 1 && PID(h) == pid) {
            snprintf(p, sizeof p, "%s/%s", dir, e->d_name);
            unlink(p);
        }
    if (d) closedir(d);
    snprintf(p, sizeof p, "%s/p%d", dir, pid);
    unlink(p);
}

/* The live MessageWindows of every process: hwnd, owner control's X window, Text. */
typedef struct { uint32_t hwnd; unsigned long xwin; char text[256]; } entry;
static int entries(entry *v, int max)
{
    DIR *d;
    struct dirent *e;
    int n = 0, k;
    unsigned h;
    pthread_once(&once, init_dir);
    if (!(d = opendir(dir))) return 0;
    while (n < max && (e = readdir(d))) {
        char p[400], b[300];
        FILE *f;
        if (sscanf(e->d_name, "w%8x%n", &h, &k) != 1 || e->d_name[k]) continue;
        if (!alive(PID(h))) { prune(PID(h)); continue; }
        snprintf(p, sizeof p, "%s/%s", dir, e->d_name);
        if (!(f = fopen(p, "r"))) continue;
        k = fread(b, 1, sizeof b - 1, f);
        fclose(f);
        b[k > 0 ? k : 0] = 0;
        v[n].hwnd = h;
        v[n].xwin = strtoul(b, NULL, 16);
        snprintf(v[n].text, sizeof v[n].text, "%s", strchr(b, ' ') ? strchr(b, ' ') + 1 : "");
        n++;
    }
    closedir(d);
    return n;
}

static int readn(int fd, void *b, size_t n)
{
    size_t got = 0;
    while (got < n) {
        ssize_t r = read(fd, (char *)b + got, n - got);
        if (r < 0 && errno == EINTR) continue;
        if (r <= 0) return -1;
        got += r;
    }
    return 0;
}

/* ---- delivery in this process ---- */

/* Runs the messages other threads sent to the windows of this waiting thread. */
static void run_queue(struct waiter *me)
{
    pthread_mutex_lock(&mu);
    while (me->q) {
        struct call *c = me->q;
        wndproc cb = win[c->hwnd & 0xFF].cb;
        me->q = c->next;
        pthread_mutex_unlock(&mu);
        c->r = cb ? cb(c->hwnd, c->msg, c->w, c->l, 1) : 0;
        pthread_mutex_lock(&mu);
        c->done = 1;
        pthread_cond_broadcast(&cv);
    }
    pthread_mutex_unlock(&mu);
}

/* Hands a message to a window of this process; *ok = 0 when it has no such window. */
static intptr_t deliver(uint32_t hwnd, uint32_t msg, intptr_t w, intptr_t l, int sync, int *ok)
{
    int i = hwnd & 0xFF;
    struct waiter *wt = NULL;
    struct call c = { hwnd, msg, w, l, 0, 0, NULL };
    wndproc cb;
    pthread_mutex_lock(&mu);
    cb = hwnd_of(i) == hwnd ? win[i].cb : NULL;
    if ((*ok = cb != NULL) && sync && !pthread_equal(win[i].owner, pthread_self()))
        for (wt = waiters; wt && !pthread_equal(wt->tid, win[i].owner); wt = wt->next) ;
    if (wt) { /* the window's thread waits in SendMessage: it runs the call */
        c.next = wt->q;
        wt->q = &c;
        if (write(wt->fd[1], "", 1) < 0) {}
        while (!c.done) pthread_cond_wait(&cv, &mu);
    }
    pthread_mutex_unlock(&mu);
    return wt ? c.r : cb ? cb(hwnd, msg, w, l, sync) : 0;
}

/* A message posted to a window of this process is run by a thread of coredll's, one at a time in their
 * order, which ends when none is left: the poster (the device library's thread) never calls into the
 * runtime, which waits for such a thread when the program ends. */
struct post { uint32_t hwnd, msg; intptr_t w, l; struct post *next; };
static struct post *pq, **pqt = &pq;
static int pq_on;

static void *post_run(void *a)
{
    int ok;
    pthread_mutex_lock(&mu);
    for (struct post *p; (p = pq); free(p), pthread_mutex_lock(&mu)) {
        if (!(pq = p->next)) pqt = &pq;
        pthread_mutex_unlock(&mu);
        deliver(p->hwnd, p->msg, p->w, p->l, 0, &ok);
    }
    pq_on = 0;
    pthread_mutex_unlock(&mu);
    return NULL;
}

static int post_local(uint32_t hwnd, uint32_t msg, intptr_t w, intptr_t l)
{
    int i = hwnd & 0xFF, ok;
    struct post *p = NULL;
    pthread_t t;
    pthread_attr_t at;
    pthread_mutex_lock(&mu);
    if ((ok = hwnd_of(i) == hwnd && win[i].cb && (p = malloc(sizeof *p)))) {
        *p = (struct post){ hwnd, msg, w, l, NULL };
        *pqt = p;
        pqt = &p->next;
        if (!pq_on && !pthread_attr_init(&at) && !pthread_attr_setdetachstate(&at, PTHREAD_CREATE_DETACHED))
            pq_on = !pthread_create(&t, &at, post_run, NULL);
    }
    pthread_mutex_unlock(&mu);
    return ok;
}

/* A message from another process, in a thread of its own: a thread that called into the runtime must
 * end (the runtime waits for its threads when the program ends). */
static void *serve(void *a)
{
    int fd = (int)(intptr_t)a, ok;
    req_t q;
    char *data = NULL;
    int64_t r = 0;
    if (!readn(fd, &q, sizeof q) && (!q.cb || ((data = calloc(1, q.cb + 2)) && !readn(fd, data, q.cb)))) {
        COPYDATASTRUCT cd = { q.data, q.cb, data };
        r = deliver(q.hwnd, q.msg, q.w, data ? (intptr_t)&cd : q.l, q.sync, &ok);
        if (q.sync && send(fd, &r, sizeof r, MSG_NOSIGNAL) < 0) {}
    }
    free(data);
    close(fd);
    return NULL;
}

static void *listener(void *a)
{
    pthread_attr_t at;
    pthread_attr_init(&at);
    pthread_attr_setdetachstate(&at, PTHREAD_CREATE_DETACHED);
    for (;;) {
        pthread_t t;
        int c = accept4(lfd, NULL, NULL, SOCK_CLOEXEC);
        if (c < 0) { if (errno == EINTR || errno == ECONNABORTED) continue; break; }
        if (pthread_create(&t, &at, serve, (void *)(intptr_t)c)) close(c);
    }
    return NULL;
}

static void cleanup(void) __attribute__((destructor));
static void cleanup(void) { if (lfd >= 0) prune(getpid()); }

static void start_listener(void) /* mu held */
{
    struct sockaddr_un a;
    pthread_t t;
    pthread_once(&once, init_dir);
    prune(getpid());
    sockpath(&a, getpid());
    if ((lfd = socket(AF_UNIX, SOCK_STREAM | SOCK_CLOEXEC, 0)) < 0) return;
    if (bind(lfd, (struct sockaddr *)&a, sizeof a) || listen(lfd, 64)) { close(lfd); lfd = -1; return; }
    pthread_create(&t, NULL, listener, NULL);
}

/* ---- delivery to another process ---- */

static int64_t wait_reply(int fd)
{
    struct waiter me = { pthread_self(), { -1, -1 }, NULL, NULL }, **pp;
    struct timespec t0, t;
    int64_t r = 0;
    char b[64];
    if (pipe2(me.fd, O_CLOEXEC | O_NONBLOCK)) return 0;
    pthread_mutex_lock(&mu);
    me.next = waiters;
    waiters = &me;
    pthread_mutex_unlock(&mu);
    clock_gettime(CLOCK_MONOTONIC, &t0);
    for (;;) {
        struct pollfd p[2] = { { fd, POLLIN, 0 }, { me.fd[0], POLLIN, 0 } };
        long left;
        run_queue(&me);
        clock_gettime(CLOCK_MONOTONIC, &t);
        left = SEND_WAIT - (t.tv_sec - t0.tv_sec) * 1000 - (t.tv_nsec - t0.tv_nsec) / 1000000;
        if (left <= 0 || (poll(p, 2, left) < 0 && errno != EINTR)) break;
        while (read(me.fd[0], b, sizeof b) > 0) ;
        if (p[0].revents) { if (readn(fd, &r, sizeof r)) r = 0; break; }
    }
    pthread_mutex_lock(&mu);
    for (pp = &waiters; *pp != &me; pp = &(*pp)->next) ;
    *pp = me.next;
    pthread_mutex_unlock(&mu);
    run_queue(&me);
    close(me.fd[0]);
    close(me.fd[1]);
    return r;
}

static intptr_t remote(uint32_t hwnd, uint32_t msg, intptr_t w, intptr_t l, int sync, int *ok)
{
    struct sockaddr_un a;
    req_t q = { hwnd, msg, w, l, sync, 0, 0 };
    const COPYDATASTRUCT *cd = msg == WM_COPYDATA && l ? (const COPYDATASTRUCT *)l : NULL;
    struct timeval tv = { 5, 0 };
    int fd = socket(AF_UNIX, SOCK_STREAM | SOCK_CLOEXEC, 0), r;
    intptr_t res = 0;
    pthread_once(&once, init_dir);
    sockpath(&a, PID(hwnd));
    if (cd) { q.cb = cd->cbData; q.data = cd->dwData; }
    setsockopt(fd, SOL_SOCKET, SO_SNDTIMEO, &tv, sizeof tv);
    while ((r = connect(fd, (struct sockaddr *)&a, sizeof a)) && errno == EINTR) ;
    *ok = !r && send(fd, &q, sizeof q, MSG_NOSIGNAL) == sizeof q &&
          (!q.cb || send(fd, cd->lpData, q.cb, MSG_NOSIGNAL) == (ssize_t)q.cb);
    if (r && (errno == ECONNREFUSED || errno == ENOENT)) prune(PID(hwnd)); /* its process is gone */
    if (*ok && sync) res = wait_reply(fd);
    close(fd);
    return res;
}

/* ---- the X display ---- */

static Display *xd;
static int (*xold)(Display *, XErrorEvent *);
static int xerr(Display *d, XErrorEvent *e) { return 0; }

static Display *xlock(void)
{
    pthread_mutex_lock(&xmu);
    if (!xd && !(xd = XOpenDisplay(NULL))) { pthread_mutex_unlock(&xmu); return NULL; }
    xold = XSetErrorHandler(xerr);
    return xd;
}

static void xunlock(void)
{
    XSync(xd, False);
    XSetErrorHandler(xold);
    pthread_mutex_unlock(&xmu);
}

static char *xname(Display *d, Window w)
{
    Atom t;
    int f;
    unsigned long n, rest;
    unsigned char *v = NULL;
    char *s = NULL;
    if (XGetWindowProperty(d, w, XInternAtom(d, "_NET_WM_NAME", False), 0, 1024, False,
                           XInternAtom(d, "UTF8_STRING", False), &t, &f, &n, &rest, &v) == Success && v && n)
        s = strdup((char *)v);
    if (v) XFree(v);
    if (!s && XFetchName(d, w, (char **)&v) && v) { s = strdup((char *)v); XFree(v); }
    return s;
}

/* The top-level window titled name (the form: a child of the root, or of a window manager's frame). */
static Window xfind(Display *d, Window w, const char *name, int depth)
{
    Window root, parent, *kids = NULL, r = 0;
    unsigned n;
    if (!XQueryTree(d, w, &root, &parent, &kids, &n)) return 0;
    while (n-- > 0 && !r) {
        char *t = xname(d, kids[n]);
        if (t && !strcasecmp(t, name)) r = kids[n];
        free(t);
        if (!r && depth) r = xfind(d, kids[n], name, depth - 1);
    }
    if (kids) XFree(kids);
    return r;
}

static int xexists(Display *d, intptr_t w)
{
    XWindowAttributes a;
    return w > 0 && w < MW && XGetWindowAttributes(d, w, &a);
}

/* The form of a window: the window itself or the ancestor that takes WM_DELETE_WINDOW. */
static Window xtop(Display *d, Window x)
{
    Window root, parent, *kids;
    unsigned n;
    Atom *pr;
    int np = 0;
    while (!XGetWMProtocols(d, x, &pr, &np) || !np) {
        if (!XQueryTree(d, x, &root, &parent, &kids, &n)) break;
        if (kids) XFree(kids);
        if (parent == root || !parent) break;
        x = parent;
    }
    if (np) XFree(pr);
    return x;
}

static KeySym keysym(unsigned vk)
{
    static const struct { unsigned char vk; KeySym ks; } t[] = {
        { 8, XK_BackSpace }, { 9, XK_Tab }, { 12, XK_Clear }, { 13, XK_Return }, { 16, XK_Shift_L },
        { 17, XK_Control_L }, { 18, XK_Alt_L }, { 19, XK_Pause }, { 20, XK_Caps_Lock }, { 27, XK_Escape },
        { 32, XK_space }, { 33, XK_Prior }, { 34, XK_Next }, { 35, XK_End }, { 36, XK_Home }, { 37, XK_Left },
        { 38, XK_Up }, { 39, XK_Right }, { 40, XK_Down }, { 45, XK_Insert }, { 46, XK_Delete },
        { 0x6A, XK_KP_Multiply }, { 0x6B, XK_KP_Add }, { 0x6D, XK_KP_Subtract }, { 0x6E, XK_KP_Decimal },
        { 0x6F, XK_KP_Divide }, { 0xA0, XK_Shift_L }, { 0xA1, XK_Shift_R }, { 0xA2, XK_Control_L },
        { 0xA3, XK_Control_R }, { 0xA4, XK_Alt_L }, { 0xA5, XK_Alt_R }, { 0xBA, XK_semicolon },
        { 0xBB, XK_equal }, { 0xBC, XK_comma }, { 0xBD, XK_minus }, { 0xBE, XK_period }, { 0xBF, XK_slash },
        { 0xC0, XK_grave }, { 0xDB, XK_bracketleft }, { 0xDC, XK_backslash }, { 0xDD, XK_bracketright },
        { 0xDE, XK_apostrophe } };
    if (vk >= '0' && vk <= '9') return XK_0 + vk - '0';
    if (vk >= 'A' && vk <= 'Z') return XK_a + vk - 'A';
    if (vk >= 0x60 && vk <= 0x69) return XK_KP_0 + vk - 0x60;
    if (vk >= 0x70 && vk <= 0x87) return XK_F1 + vk - 0x70;
    for (size_t i = 0; i < sizeof t / sizeof *t; i++)
        if (t[i].vk == vk) return t[i].ks;
    return 0;
}

/* ---- the MessageWindow stand-in's calls ---- */

intptr_t CeMsgWindowCreate(wndproc cb, intptr_t xwin)
{
    int i;
    pthread_mutex_lock(&mu);
    if (lfd < 0) start_listener();
    for (i = 1; i < 256 && win[i].cb; i++) ;
    if (i < 256) {
        win[i].cb = cb;
        win[i].owner = pthread_self();
        win[i].xwin = xwin;
        win[i].text[0] = 0;
        publish(i);
    }
    pthread_mutex_unlock(&mu);
    return i < 256 ? hwnd_of(i) : 0;
}

void CeMsgWindowSetText(intptr_t hwnd, const char *text)
{
    int i = hwnd & 0xFF;
    pthread_mutex_lock(&mu);
    if (hwnd_of(i) == hwnd && win[i].cb) {
        snprintf(win[i].text, sizeof win[i].text, "%s", text ? text : "");
        publish(i);
    }
    pthread_mutex_unlock(&mu);
}

void CeMsgWindowDestroy(intptr_t hwnd)
{
    int i = hwnd & 0xFF;
    char p[260];
    pthread_mutex_lock(&mu);
    if (hwnd_of(i) == hwnd && win[i].cb) {
        win[i].cb = NULL;
        snprintf(p, sizeof p, "%s/w%08x", dir, (unsigned)hwnd);
        unlink(p);
    }
    pthread_mutex_unlock(&mu);
}

/* ---- messages ---- */

uint32_t RegisterWindowMessage(const char *name)
{
    uint32_t h = 2166136261u;
    if (!name || !*name) return 0;
    for (; *name; name++) h = (h ^ (unsigned char)toupper((unsigned char)*name)) * 16777619u;
    return 0xC000 + h % 0x4000;
}
uint32_t RegisterWindowMessageW(const char *name) { return RegisterWindowMessage(name); }

static intptr_t message(intptr_t hwnd, uint32_t msg, intptr_t w, intptr_t l, int sync, int *ok)
{
    Display *d;
    *ok = 0;
    if (hwnd == HWND_BROADCAST) {
        entry v[64];
        int n = entries(v, 64), k;
        for (int i = 0; i < n; i++)
            if (PID(v[i].hwnd) != getpid() || !(sync ? (deliver(v[i].hwnd, msg, w, l, sync, &k), k) : post_local(v[i].hwnd, msg, w, l)))
                remote(v[i].hwnd, msg, w, l, sync, &k);
        *ok = 1;
        return 0;
    }
    if (ISMW(hwnd)) {
        intptr_t r = PID(hwnd) != getpid() ? 0 : sync ? deliver(hwnd, msg, w, l, sync, ok) : (*ok = post_local(hwnd, msg, w, l), 0);
        return *ok ? r : remote(hwnd, msg, w, l, sync, ok);
    }
    if (!(d = xlock())) return 0;
    if ((*ok = xexists(d, hwnd)) && msg == WM_CLOSE) { /* the form's close box */
        Window x = xtop(d, hwnd);
        XEvent e = { .xclient = { ClientMessage, 0, True, d, x, XInternAtom(d, "WM_PROTOCOLS", False), 32 } };
        e.xclient.data.l[0] = XInternAtom(d, "WM_DELETE_WINDOW", False);
        e.xclient.data.l[1] = CurrentTime;
        XSendEvent(d, x, False, NoEventMask, &e);
    }
    xunlock();
    return 0;
}

intptr_t SendMessage(intptr_t hwnd, uint32_t msg, intptr_t w, intptr_t l)
{
    int ok;
    return message(hwnd, msg, w, l, 1, &ok);
}

int32_t SendMessageW(intptr_t hwnd, uint32_t msg, int32_t w, int32_t l)
{
    int ok;
    return message(hwnd, msg, w, l, 1, &ok);
}

intptr_t PostMessage(intptr_t hwnd, uint32_t msg, intptr_t w, intptr_t l)
{
    int ok;
    if (msg == WM_COPYDATA) return 0; /* sent only, as on Windows */
    message(hwnd, msg, w, l, 0, &ok);
    return ok;
}

/* ---- windows ---- */

static intptr_t find(const char *cls, const char *name)
{
    entry v[64];
    int n;
    intptr_t r = 0;
    Display *d;
    if (cls || !name) return 0; /* no CE window classes (task bar, SIP) here */
    n = entries(v, 64);
    for (int i = 0; i < n; i++)
        if (!strcasecmp(v[i].text, name)) return v[i].hwnd;
    if ((d = xlock())) {
        r = xfind(d, DefaultRootWindow(d), name, 1);
        xunlock();
    }
    return r;
}
intptr_t FindWindow(const char *cls, const char *name) { return find(cls, name); }
intptr_t FindWindowW(const char *cls, const char *name) { return find(cls, name); }

intptr_t IsWindow(intptr_t hwnd)
{
    Display *d;
    int r = 0;
    if (ISMW(hwnd)) {
        entry v[64];
        int n = entries(v, 64);
        for (int i = 0; i < n; i++) r |= v[i].hwnd == hwnd;
    } else if ((d = xlock())) {
        r = xexists(d, hwnd);
        xunlock();
    }
    return r;
}

int32_t GetWindowTextW(intptr_t hwnd, char *buf, int32_t max)
{
    Display *d;
    char *t = NULL;
    if (!buf || max <= 0) return 0;
    *buf = 0;
    if (ISMW(hwnd)) {
        entry v[64];
        int n = entries(v, 64);
        for (int i = 0; i < n; i++)
            if (v[i].hwnd == hwnd) t = strdup(v[i].text);
    } else if ((d = xlock())) {
        if (xexists(d, hwnd)) t = xname(d, hwnd);
        xunlock();
    }
    if (t) snprintf(buf, max, "%s", t);
    free(t);
    return strlen(buf);
}

/* Thread id (the pid here) of a window, and its process: a MessageWindow's from its hwnd; a form's
 * from _NET_WM_PID, or from the process whose MessageWindow's control is of the same X client. */
intptr_t GetWindowThreadProcessId(intptr_t hwnd, uint32_t *pid)
{
    Display *d;
    int p = 0;
    if (ISMW(hwnd)) p = IsWindow(hwnd) ? PID(hwnd) : 0;
    else if ((d = xlock())) {
        Atom t;
        int f;
        unsigned long n, rest, mask = ((_XPrivDisplay)d)->private4; /* resource_mask */
        unsigned char *v = NULL;
        if (xexists(d, hwnd)) {
            if (XGetWindowProperty(d, hwnd, XInternAtom(d, "_NET_WM_PID", False), 0, 1, False, XA_CARDINAL,
                                   &t, &f, &n, &rest, &v) == Success && v && n)
                p = (int)*(unsigned long *)v;
            if (!p) {
                entry e[64];
                int k = entries(e, 64);
                for (int i = 0; i < k && !p; i++)
                    if (e[i].xwin && (e[i].xwin & ~mask) == ((unsigned long)hwnd & ~mask)) p = PID(e[i].hwnd);
            }
        }
        if (v) XFree(v);
        xunlock();
    }
    if (pid && p) *pid = p;
    return p;
}

/* Hidden or minimized, a form leaves the display (no window manager keeps icons); shown, it comes on
 * top. A form minimized while it loads is mapped by Mono right after: it is taken off when it shows. */
static void *unmap_shown(void *a)
{
    for (int i = 0; i < 150; i++) {
        Display *d = xlock();
        XWindowAttributes at;
        int up = d && XGetWindowAttributes(d, (Window)a, &at) && at.map_state == IsViewable;
        if (up) XUnmapWindow(d, (Window)a);
        if (d) xunlock();
        if (up || !d) break;
        usleep(20000);
    }
    return NULL;
}

intptr_t ShowWindow(intptr_t hwnd, int32_t cmd)
{
    Display *d;
    XWindowAttributes a;
    int was = 0;
    pthread_t t;
    if (ISMW(hwnd) || !(d = xlock())) return 0;
    if (xexists(d, hwnd)) {
        Window w = xtop(d, hwnd);
        was = XGetWindowAttributes(d, w, &a) && a.map_state != IsUnmapped;
        if (cmd != 0 && cmd != 2 && cmd != 6 && cmd != 7 && cmd != 11) XMapRaised(d, w);
        else if (was) XUnmapWindow(d, w);
        else if (!pthread_create(&t, NULL, unmap_shown, (void *)w)) pthread_detach(t);
    }
    xunlock();
    return was;
}

intptr_t EnableWindow(intptr_t hwnd, int32_t enable) { return 0; }
intptr_t SetWindowPos(intptr_t hwnd, intptr_t after, int32_t x, int32_t y, int32_t cx, int32_t cy, int32_t f) { return 1; }
int32_t MoveWindow(intptr_t hwnd, int32_t x, int32_t y, int32_t w, int32_t h, int32_t repaint) { return 1; }
intptr_t SetForegroundWindow(intptr_t hwnd) { return 1; }

intptr_t GetActiveWindow(void)
{
    Display *d;
    Window w = 0;
    int rev;
    if ((d = xlock())) {
        XGetInputFocus(d, &w, &rev);
        xunlock();
    }
    return w > PointerRoot ? (intptr_t)w : 0;
}

typedef struct { int32_t left, top, right, bottom; } RECT;
static RECT workarea;

int32_t SetRect(RECT *r, int32_t l, int32_t t, int32_t rt, int32_t b)
{
    if (!r) return 0;
    *r = (RECT){ l, t, rt, b };
    return 1;
}

static RECT screen(void)
{
    Display *d;
    RECT r = { 0, 0, 800, 480 };
    if ((d = xlock())) {
        r.right = DisplayWidth(d, DefaultScreen(d));
        r.bottom = DisplayHeight(d, DefaultScreen(d));
        xunlock();
    }
    return r;
}

int32_t GetWindowRect(intptr_t hwnd, RECT *r)
{
    Display *d;
    XWindowAttributes a;
    Window c;
    int x, y, ok = 0;
    if (!r || !hwnd) return 0;
    if (ISMW(hwnd)) { *r = (RECT){ 0, 0, 0, 0 }; return 1; }
    if ((d = xlock())) {
        if ((ok = xexists(d, hwnd) && XGetWindowAttributes(d, hwnd, &a) &&
                  XTranslateCoordinates(d, hwnd, a.root, 0, 0, &x, &y, &c)))
            *r = (RECT){ x, y, x + a.width, y + a.height };
        xunlock();
    }
    return ok;
}

int32_t SystemParametersInfo(int32_t action, int32_t param, RECT *r, int32_t ini)
{
    if (!r) return 0;
    if (action == 0x30) *r = workarea.right ? workarea : screen(); /* SPI_GETWORKAREA */
    else if (action == 0x2F) workarea = *r;                       /* SPI_SETWORKAREA */
    return 1;
}

intptr_t SetCursorPos(int32_t x, int32_t y)
{
    Display *d;
    if (!(d = xlock())) return 0;
    XWarpPointer(d, None, DefaultRootWindow(d), 0, 0, 0, 0, x, y);
    xunlock();
    return 1;
}

/* A window's device context is its X window, tagged; GetDC(NULL) is the screen's. A Graphics' HDC
 * (Mono gives its libgdiplus GpGraphics, busy until ReleaseHdc) is drawn on with libgdiplus. */
#define DC_TAG ((intptr_t)1 << 32)
intptr_t GetDC(intptr_t hwnd)
{
    Display *d;
    if (!hwnd && (d = xlock())) {
        hwnd = DefaultRootWindow(d);
        xunlock();
    }
    return hwnd ? DC_TAG | hwnd : 0;
}
int32_t ReleaseDC(intptr_t hwnd, intptr_t dc) { return dc != 0; }

intptr_t BitBlt(intptr_t dst, int32_t x, int32_t y, int32_t w, int32_t h, intptr_t src, int32_t sx, int32_t sy,
                uint32_t rop)
{
    Display *d;
    XWindowAttributes a;
    XImage *im = NULL;
    void *g = dlopen("libgdiplus.so.0", RTLD_LAZY | RTLD_NOLOAD), *bmp, *hdc;
    int (*create)(int, int, int, int, void *, void **) = g ? dlsym(g, "GdipCreateBitmapFromScan0") : NULL;
    int (*draw)(void *, void *, int, int, int, int) = g ? dlsym(g, "GdipDrawImageRectI") : NULL;
    int (*dispose)(void *) = g ? dlsym(g, "GdipDisposeImage") : NULL;
    int (*release)(void *, void *) = g ? dlsym(g, "GdipReleaseDC") : NULL;
    int (*get)(void *, void **) = g ? dlsym(g, "GdipGetDC") : NULL;
    int ok = 0;
    if (!dst || (src & ~(intptr_t)0xFFFFFFFF) != DC_TAG || (dst & ~(intptr_t)0xFFFFFFFF) == DC_TAG ||
        !create || !draw || !dispose || !release || !get) {
        if (g) dlclose(g);
        return 1; /* only a window's pixels into a Graphics are copied here */
    }
    if ((d = xlock())) {
        Window win = src & 0xFFFFFFFF;
        if (XGetWindowAttributes(d, win, &a) && a.map_state == IsViewable) {
            if (w > a.width - sx) w = a.width - sx;
            if (h > a.height - sy) h = a.height - sy;
            if (w > 0 && h > 0) im = XGetImage(d, win, sx, sy, w, h, AllPlanes, ZPixmap);
        }
        xunlock();
    }
    if (im && im->bits_per_pixel == 32)
        for (int r = 0; r < h; r++)
            for (int c = 0; c < w; c++) im->data[r * im->bytes_per_line + c * 4 + 3] = (char)0xFF; /* opaque */
    if (im && im->bits_per_pixel == 32 && !create(w, h, im->bytes_per_line, 0x26200A /* 32bppARGB */, im->data, &bmp)) {
        if (!release((void *)dst, (void *)dst)) { /* ready to draw, then busy again as the caller has it */
            ok = !draw((void *)dst, bmp, x, y, w, h);
            get((void *)dst, &hdc);
        }
        dispose(bmp);
    }
    if (im) XDestroyImage(im);
    dlclose(g);
    return ok;
}
int32_t AddFontResource(const char *name) { return 1; }
int32_t RemoveFontResource(const char *name) { return 1; }

/* ---- keys ---- */

void keybd_event(uint8_t vk, uint8_t scan, uint32_t flags, uint32_t extra)
{
    Display *d;
    KeySym ks = keysym(vk);
    KeyCode kc;
    Window f, root, parent, *kids = NULL;
    unsigned n;
    int rev;
    if (!ks || !(d = xlock())) return;
    XGetInputFocus(d, &f, &rev);
    if (f <= PointerRoot && XQueryTree(d, DefaultRootWindow(d), &root, &parent, &kids, &n)) {
        /* no window manager gives the focus: the topmost form is the foreground window */
        while (n-- > 0) {
            XWindowAttributes a;
            char *t = xname(d, kids[n]);
            int top = t && XGetWindowAttributes(d, kids[n], &a) && a.map_state == IsViewable;
            free(t);
            if (top) { XSetInputFocus(d, kids[n], RevertToPointerRoot, CurrentTime); break; }
        }
        if (kids) XFree(kids);
    }
    if ((kc = XKeysymToKeycode(d, ks))) XTestFakeKeyEvent(d, kc, !(flags & 2), CurrentTime);
    xunlock();
}

int16_t GetAsyncKeyState(int32_t vk)
{
    Display *d;
    char keys[32];
    KeyCode kc = 0;
    if (!(d = xlock())) return 0;
    if (keysym(vk) && (kc = XKeysymToKeycode(d, keysym(vk)))) XQueryKeymap(d, keys);
    xunlock();
    return kc && keys[kc / 8] & 1 << kc % 8 ? (int16_t)0x8000 : 0;
}
int16_t GetKeyState(int32_t vk) { return GetAsyncKeyState(vk); }

/* ---- processes ---- */

intptr_t OpenProcess(intptr_t access, intptr_t inherit, intptr_t pid)
{
    return pid > 0 && pid < 0x400000 && alive(pid) ? PROCH | pid : 0;
}

static int gone(int pid)
{
    char p[64], b[512], *s;
    FILE *f;
    int n = 0;
    if (kill(pid, 0) && errno == ESRCH) return 1;
    snprintf(p, sizeof p, "/proc/%d/stat", pid);
    if (!(f = fopen(p, "r"))) return 1;
    n = fread(b, 1, sizeof b - 1, f);
    fclose(f);
    b[n > 0 ? n : 0] = 0;
    return (s = strrchr(b, ')')) && s[1] && s[2] == 'Z';
}

intptr_t WaitForSingleObject(intptr_t h, intptr_t ms)
{
    uint32_t t = (uint32_t)ms;
    if ((h & ~0x3FFFFF) != PROCH) return 0xFFFFFFFF; /* WAIT_FAILED */
    for (uint32_t waited = 0; !gone(h & 0x3FFFFF); waited += 20) {
        if (t != 0xFFFFFFFF && waited >= t) return 0x102; /* WAIT_TIMEOUT */
        usleep(20000);
    }
    return 0;
}

intptr_t TerminateProcess(intptr_t h, intptr_t code)
{
    return (h & ~0x3FFFFF) == PROCH && !kill(h & 0x3FFFFF, SIGKILL);
}

intptr_t CloseHandle(intptr_t h) { return h != 0 && h != -1; }

/* ---- devices, power, memory, libraries ---- */

int32_t CreateFile(const char *name, uint32_t access, uint32_t share, int32_t sa, uint32_t disp, uint32_t flags,
                   int32_t tmpl)
{
    static int n;
    return 0x60000000 + __sync_add_and_fetch(&n, 1); /* a device (NDS0:) handle */
}

int32_t DeviceIoControl(int32_t h, uint32_t code, const char *in, int32_t nin, void *out, int32_t nout,
                        int32_t *ret, int32_t ov)
{
    if (ret) *ret = 0;
    return 1;
}

int32_t SetSystemPowerState(const char *state, int32_t flags, int32_t opt) { return 0; }

void *LocalAlloc(int32_t flags, int32_t n) { return flags & 0x40 ? calloc(1, n) : malloc(n); }
void *LocalFree(void *p)
{
    free(p);
    return NULL;
}

intptr_t LoadLibrary(const char *name) { return 0; } /* no language DLLs here */
int32_t FreeLibrary(intptr_t h) { return 1; }
int32_t LoadString(intptr_t h, uint32_t id, char *buf, int32_t max)
{
    if (buf && max > 0) *buf = 0;
    return 0;
}

/* ---- versions ---- */

/* A file's VS_FIXEDFILEINFO (52 bytes, signature 0xFEEF04BD), found in its version resource. */
static int fixedinfo(const char *name, unsigned char *out)
{
    int fd = name ? open(name, O_RDONLY | O_CLOEXEC) : -1, ok = 0;
    struct stat st;
    unsigned char *m;
    if (fd < 0) return 0;
    if (!fstat(fd, &st) && st.st_size > 52 && (m = mmap(NULL, st.st_size, PROT_READ, MAP_PRIVATE, fd, 0)) != MAP_FAILED) {
        if (m[0] == 'M' && m[1] == 'Z')
            for (off_t i = 0; i + 52 <= st.st_size && !ok; i += 4)
                if (!memcmp(m + i, "\xBD\x04\xEF\xFE\x00\x00\x01\x00", 8)) { memcpy(out, m + i, 52); ok = 1; }
        munmap(m, st.st_size);
    }
    close(fd);
    return ok;
}

int32_t GetFileVersionInfoSize(const char *name, int32_t *handle)
{
    unsigned char b[52];
    if (handle) *handle = 0;
    return fixedinfo(name, b) ? 52 : 0;
}

int32_t GetFileVersionInfo(const char *name, int32_t handle, int32_t size, void *buf)
{
    unsigned char b[52];
    if (!buf || size < 52 || !fixedinfo(name, b)) return 0;
    memcpy(buf, b, 52);
    return 1;
}

int32_t VerQueryValue(void *buf, const char *sub, void **p, uint32_t *len)
{
    if (!buf || !sub || sub[strspn(sub, "\\")]) return 0; /* only the root block: VS_FIXEDFILEINFO */
    *p = buf;
    *len = 52;
    return 1;
}

typedef struct { uint32_t size, major, minor, build, platform; uint16_t csd[128]; } OSVERSIONINFO;
int32_t GetVersionEx(OSVERSIONINFO *v)
{
    if (!v) return 0;
    v->major = 6; /* Windows CE 6.0 */
    v->minor = 0;
    v->build = 0;
    v->platform = 3; /* VER_PLATFORM_WIN32_CE */
    v->csd[0] = 0;
    return 1;
}
