/* Stand-in for coredll's window messages: PostMessage, SendMessage (also WM_COPYDATA), GetMessage,
 * PeekMessage, TranslateMessage, DispatchMessage, IsWindow, DestroyWindow, SetWindowPos,
 * RegisterWindowMessage, GetWindowThreadProcessId and GetForegroundWindow. Messages are really
 * delivered, within a process and between processes.
 * A window handle is (pid << 8) | n, so it names its process. Each process binds a datagram socket
 * /tmp/ntwm/<pid>; a message for a window of another process goes there, that process's listener
 * thread queues it for the window's thread, and the answer to a SendMessage comes back the same way.
 * A window's messages are handled on the thread that created it: in its GetMessage or PeekMessage, or
 * while it waits in a SendMessage of its own (as Windows does).
 * CreateMessageWindow, WaitMessageNotice and SetMessagePump are the stand-in's own calls, for the
 * MessageWindow stand-in (stubs/WindowsCE/Microsoft.WindowsCE.Forms): a window gets a procedure, and
 * WaitMessageNotice names a window (of those that ask for it) when a message is queued for it, so that
 * its WinForms thread can be asked to take it; the pump is called while GetMessage waits, so that a
 * WinForms timer of a thread with a native message loop still ticks. */
#define _GNU_SOURCE
#include <errno.h>
#include <pthread.h>
#include <signal.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <stdio.h>
#include <sys/socket.h>
#include <sys/stat.h>
#include <sys/un.h>
#include <time.h>
#include <unistd.h>

#define WM_NULL 0
#define WM_QUIT 0x12
#define WM_COPYDATA 0x4A
#define SOCKDIR "/tmp/ntwm"

typedef intptr_t (*wndproc_t)(intptr_t hwnd, int32_t msg, intptr_t w, intptr_t l);
typedef void (*pump_t)(void);

/* CE layout: DWORD dwData, DWORD cbData, PVOID lpData */
typedef struct { uint32_t dwData, cbData; void *lpData; } COPYDATASTRUCT;
typedef struct { intptr_t hwnd; int32_t message; intptr_t wparam, lparam; int32_t time, x, y; } MSG;

typedef struct tq tq;
typedef struct item {
    struct item *next;
    intptr_t hwnd, w, l, result;
    int32_t msg;
    int sent, done;             /* a SendMessage waiting for its result */
    tq *from;                   /* ... from a thread of this process */
    int pid; uint32_t id;       /* ... from another process */
    COPYDATASTRUCT cds;         /* WM_COPYDATA from another process: the copied block */
} item;
struct tq { pthread_cond_t cond; item *head; };
typedef struct { intptr_t hwnd; tq *q; wndproc_t proc; int notice, tid; } win;

enum { POST = 1, SEND, REPLY, QUERY };
typedef struct { int32_t kind, pid, msg; uint32_t id, dwData, cbData; intptr_t hwnd, w, l, result; } pkt;

static pthread_mutex_t mx = PTHREAD_MUTEX_INITIALIZER;
static win wins[256];
static int lastslot;
static item *pending;           /* our SendMessages to other processes, waiting for REPLY */
static uint32_t nextid;
static pump_t pump;
static int sock = -1;
static __thread tq *myq;
static intptr_t notices[256];   /* windows with new messages, for WaitMessageNotice */
static int nnotices;
static pthread_cond_t noticed = PTHREAD_COND_INITIALIZER;

static tq *thisq(void)
{
    if (!myq) {
        myq = calloc(1, sizeof(tq));
        pthread_cond_init(&myq->cond, NULL);
    }
    return myq;
}

/* A 32-bit argument may arrive zero-extended; a value that fits 32 bits is read as signed. */
static intptr_t arg(intptr_t v) { return ((uint64_t)v >> 32) == 0 ? (intptr_t)(int32_t)v : v; }
static int pidof(intptr_t hwnd) { return (int)((uint32_t)hwnd >> 8); }

static win *find(intptr_t hwnd)
{
    win *w = &wins[hwnd & 0xFF];
    return (hwnd && w->hwnd == hwnd) ? w : NULL;
}

static void path(struct sockaddr_un *a, int pid)
{
    memset(a, 0, sizeof(*a));
    a->sun_family = AF_UNIX;
    snprintf(a->sun_path, sizeof(a->sun_path), SOCKDIR "/%d", pid);
}

static int sendpkt(int pid, pkt *p, const void *data)
{
    struct sockaddr_un a;
    char *buf = malloc(sizeof(pkt) + p->cbData);
    memcpy(buf, p, sizeof(pkt));
    if (p->cbData) memcpy(buf + sizeof(pkt), data, p->cbData);
    path(&a, pid);
    ssize_t n = sendto(sock, buf, sizeof(pkt) + p->cbData, 0, (struct sockaddr *)&a, sizeof(a));
    free(buf);
    return n >= 0;
}

static void enqueue(win *w, item *it)
{
    item **p = &w->q->head;
    int i = 0;
    while (*p) p = &(*p)->next;
    it->next = NULL;
    *p = it;
    pthread_cond_broadcast(&w->q->cond);
    while (i < nnotices && notices[i] != w->hwnd) i++;
    if (w->notice && i == nnotices && nnotices < 256) {
        notices[nnotices++] = w->hwnd;
        pthread_cond_broadcast(&noticed);
    }
}

static void *listener(void *unused)
{
    size_t size = sizeof(pkt) + (1 << 20);
    char *buf = malloc(size);
    for (;;) {
        ssize_t n = recv(sock, buf, size, 0);
        if (n < (ssize_t)sizeof(pkt)) continue;
        pkt *p = (pkt *)buf, r = { .kind = REPLY, .pid = getpid(), .id = p->id };
        pthread_mutex_lock(&mx);
        if (p->kind == REPLY) {
            for (item *it = pending; it; it = it->next)
                if (it->id == p->id) {
                    it->result = p->result;
                    it->done = 1;
                    pthread_cond_broadcast(&it->from->cond);
                }
        } else if (p->kind == QUERY) {
            r.result = find(p->hwnd) != NULL;
            r.kind = -REPLY;
        } else {
            win *w = find(p->hwnd);
            if (w) {
                item *it = calloc(1, sizeof(item));
                it->hwnd = p->hwnd; it->msg = p->msg; it->w = p->w; it->l = p->l;
                if (p->kind == SEND) {
                    it->sent = 1; it->pid = p->pid; it->id = p->id;
                    if (p->msg == WM_COPYDATA) {
                        it->cds.dwData = p->dwData;
                        it->cds.cbData = p->cbData;
                        it->cds.lpData = malloc(p->cbData + 1);
                        memcpy(it->cds.lpData, buf + sizeof(pkt), p->cbData);
                    }
                }
                enqueue(w, it);
            } else if (p->kind == SEND)
                r.kind = -REPLY;
        }
        pthread_mutex_unlock(&mx);
        /* answered here: a query, or a message for a window that is gone */
        if (r.kind == -REPLY) {
            r.kind = REPLY;
            sendpkt(p->pid, &r, NULL);
        }
    }
    return unused;
}

static void cleanup(void)
{
    struct sockaddr_un a;
    path(&a, getpid());
    unlink(a.sun_path);
}

/* Binds this process's socket and starts its listener; called with mx held. */
static void ensure_sock(void)
{
    if (sock >= 0) return;
    struct sockaddr_un a;
    pthread_t t;
    int size = 4 << 20;
    mkdir(SOCKDIR, 0777);
    chmod(SOCKDIR, 0777);
    path(&a, getpid());
    unlink(a.sun_path);
    sock = socket(AF_UNIX, SOCK_DGRAM | SOCK_CLOEXEC, 0);
    setsockopt(sock, SOL_SOCKET, SO_SNDBUF, &size, sizeof(size));
    setsockopt(sock, SOL_SOCKET, SO_RCVBUF, &size, sizeof(size));
    bind(sock, (struct sockaddr *)&a, sizeof(a));
    atexit(cleanup);
    pthread_create(&t, NULL, listener, NULL);
    pthread_detach(t);
}

/* Handles the first message sent to this thread, if any; called with mx held, which it releases
 * while the window procedure runs. */
static int handle_sent(tq *q)
{
    item **p = &q->head;
    while (*p && !(*p)->sent) p = &(*p)->next;
    item *it = *p;
    if (!it) return 0;
    *p = it->next;
    win *w = find(it->hwnd);
    wndproc_t proc = w ? w->proc : NULL;
    intptr_t l = it->msg == WM_COPYDATA && it->pid ? (intptr_t)&it->cds : it->l;
    intptr_t r = 0;
    pthread_mutex_unlock(&mx);
    if (proc) r = proc(it->hwnd, it->msg, it->w, l);
    pthread_mutex_lock(&mx);
    if (it->from) {
        it->result = r;
        it->done = 1;
        pthread_cond_broadcast(&it->from->cond);
    } else {
        pkt rep = { .kind = REPLY, .pid = getpid(), .id = it->id, .result = r };
        pthread_mutex_unlock(&mx);
        sendpkt(it->pid, &rep, NULL);
        free(it->cds.lpData);
        free(it);
        pthread_mutex_lock(&mx);
    }
    return 1;
}

static item *take_posted(tq *q, int remove)
{
    item **p = &q->head;
    while (*p && (*p)->sent) p = &(*p)->next;
    item *it = *p;
    if (it && remove) *p = it->next;
    return it;
}

static void fill(MSG *m, item *it)
{
    memset(m, 0, sizeof(*m));
    if (!it) return;
    m->hwnd = it->hwnd; m->message = it->msg; m->wparam = it->w; m->lparam = it->l;
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    m->time = (int32_t)(t.tv_sec * 1000 + t.tv_nsec / 1000000);
}

static int alive(int pid) { return pid > 0 && (kill(pid, 0) == 0 || errno == EPERM); }

/* Sends p to the window's process and waits for its REPLY, handling what is sent to this thread
 * meanwhile; called with mx held. 0 when that process is gone. */
static intptr_t ask(pkt *p, const void *data)
{
    item it = { .sent = 1, .from = thisq(), .id = ++nextid };
    ensure_sock();
    p->pid = getpid();
    p->id = it.id;
    it.next = pending;
    pending = &it;
    pthread_mutex_unlock(&mx);
    int sent = sendpkt(pidof(p->hwnd), p, data);
    pthread_mutex_lock(&mx);
    if (!sent) it.done = 1;
    while (!it.done) {
        if (handle_sent(it.from)) continue;
        struct timespec t;
        clock_gettime(CLOCK_REALTIME, &t);
        t.tv_sec += 1;
        if (pthread_cond_timedwait(&it.from->cond, &mx, &t) == ETIMEDOUT && !alive(pidof(p->hwnd))) break;
    }
    item **i = &pending;
    while (*i != &it) i = &(*i)->next;
    *i = it.next;
    return it.result;
}

intptr_t CreateMessageWindow(wndproc_t proc, int notice)
{
    pthread_mutex_lock(&mx);
    ensure_sock();
    intptr_t hwnd = 0;
    for (int i = 1; i <= 255 && !hwnd; i++) {
        int n = (lastslot + i) % 255 + 1;
        if (!wins[n].hwnd) {
            lastslot = n;
            hwnd = ((intptr_t)getpid() << 8) | n;
            wins[n] = (win){ hwnd, thisq(), proc, notice, gettid() };
        }
    }
    pthread_mutex_unlock(&mx);
    return hwnd;
}

void SetMessagePump(pump_t p) { pump = p; }

/* Names a window (created with a notice) that a message was queued for; 0 when none came within 0.2 s,
 * so that the caller's runtime can stop its thread. */
intptr_t WaitMessageNotice(void)
{
    struct timespec t;
    intptr_t hwnd = 0;
    clock_gettime(CLOCK_REALTIME, &t);
    t.tv_nsec += 200000000;
    if (t.tv_nsec >= 1000000000) { t.tv_sec++; t.tv_nsec -= 1000000000; }
    pthread_mutex_lock(&mx);
    if (!nnotices) pthread_cond_timedwait(&noticed, &mx, &t);
    if (nnotices) {
        hwnd = notices[0];
        memmove(notices, notices + 1, --nnotices * sizeof(intptr_t));
    }
    pthread_mutex_unlock(&mx);
    return hwnd;
}

int DestroyWindow(intptr_t hwnd)
{
    pthread_mutex_lock(&mx);
    win *w = find((int32_t)hwnd);
    if (w) memset(w, 0, sizeof(*w));
    pthread_mutex_unlock(&mx);
    return w != NULL;
}

int IsWindow(intptr_t hwnd)
{
    hwnd = (int32_t)hwnd;
    pthread_mutex_lock(&mx);
    int r = find(hwnd) != NULL;
    if (pidof(hwnd) != getpid() && alive(pidof(hwnd))) {
        pkt p = { .kind = QUERY, .hwnd = hwnd };
        r = (int)ask(&p, NULL);
    }
    pthread_mutex_unlock(&mx);
    return r;
}

int PostMessage(intptr_t hwnd, int32_t msg, intptr_t w, intptr_t l)
{
    hwnd = (int32_t)hwnd; w = arg(w); l = arg(l);
    int ok = 0;
    pthread_mutex_lock(&mx);
    if (pidof(hwnd) == getpid()) {
        win *wi = find(hwnd);
        if (wi) {
            item *it = calloc(1, sizeof(item));
            it->hwnd = hwnd; it->msg = msg; it->w = w; it->l = l;
            enqueue(wi, it);
            ok = 1;
        }
        pthread_mutex_unlock(&mx);
    } else if (hwnd > 0xFF) {
        ensure_sock();
        pthread_mutex_unlock(&mx);
        pkt p = { .kind = POST, .pid = getpid(), .msg = msg, .hwnd = hwnd, .w = w, .l = l };
        ok = sendpkt(pidof(hwnd), &p, NULL);
    } else
        pthread_mutex_unlock(&mx);
    return ok;
}

intptr_t SendMessage(intptr_t hwnd, int32_t msg, intptr_t w, intptr_t l)
{
    hwnd = (int32_t)hwnd; w = arg(w); l = arg(l);
    item it = { .hwnd = hwnd, .msg = msg, .w = w, .l = l, .sent = 1 };
    intptr_t r = 0;
    pthread_mutex_lock(&mx);
    tq *q = it.from = thisq();
    win *wi = find(hwnd);
    if (pidof(hwnd) != getpid()) {
        COPYDATASTRUCT *cds = msg == WM_COPYDATA ? (COPYDATASTRUCT *)l : NULL;
        pkt p = { .kind = SEND, .msg = msg, .hwnd = hwnd, .w = w, .l = l };
        if (cds) { p.dwData = cds->dwData; p.cbData = cds->cbData; }
        if (hwnd > 0xFF) r = ask(&p, cds ? cds->lpData : NULL);
    } else if (wi && wi->q == q) {
        wndproc_t proc = wi->proc;
        pthread_mutex_unlock(&mx);
        return proc(hwnd, msg, w, l);
    } else if (wi) {
        enqueue(wi, &it);
        while (!it.done)
            if (!handle_sent(q)) pthread_cond_wait(&q->cond, &mx);
        r = it.result;
    }
    pthread_mutex_unlock(&mx);
    return r;
}

int PeekMessage(MSG *m, intptr_t hwnd, int32_t min, int32_t max, int32_t remove)
{
    pthread_mutex_lock(&mx);
    tq *q = thisq();
    while (handle_sent(q)) ;
    item *it = take_posted(q, remove & 1);
    fill(m, it);
    if (remove & 1) free(it);
    pthread_mutex_unlock(&mx);
    return it != NULL;
}

int GetMessage(MSG *m, intptr_t hwnd, int32_t min, int32_t max)
{
    pthread_mutex_lock(&mx);
    tq *q = thisq();
    for (;;) {
        if (handle_sent(q)) continue;
        item *it = take_posted(q, 1);
        if (it) {
            fill(m, it);
            free(it);
            pthread_mutex_unlock(&mx);
            return m->message != WM_QUIT;
        }
        if (!pump) {
            pthread_cond_wait(&q->cond, &mx);
            continue;
        }
        struct timespec t;
        clock_gettime(CLOCK_REALTIME, &t);
        t.tv_nsec += 100000000;
        if (t.tv_nsec >= 1000000000) { t.tv_sec++; t.tv_nsec -= 1000000000; }
        if (pthread_cond_timedwait(&q->cond, &mx, &t) == ETIMEDOUT) {
            /* nothing came: let the pump run (timers), and hand back a WM_NULL */
            pthread_mutex_unlock(&mx);
            pump();
            fill(m, NULL);
            return 1;
        }
    }
}

intptr_t DispatchMessage(MSG *m)
{
    pthread_mutex_lock(&mx);
    win *w = find((int32_t)m->hwnd);
    wndproc_t proc = w ? w->proc : NULL;
    pthread_mutex_unlock(&mx);
    return proc ? proc(m->hwnd, m->message, m->wparam, m->lparam) : 0;
}

int TranslateMessage(MSG *m) { return 1; }

/* The thread that created a window of this process, and the process its handle names. */
int GetWindowThreadProcessId(intptr_t hwnd, int32_t *pid)
{
    hwnd = (int32_t)hwnd;
    pthread_mutex_lock(&mx);
    win *w = find(hwnd);
    int tid = w ? w->tid : 0;
    pthread_mutex_unlock(&mx);
    if (w && pid) *pid = pidof(hwnd);
    return tid;
}

/* The windows here are message windows, which are never in front: no foreground window is known. */
intptr_t GetForegroundWindow(void) { return 0; }

int SetWindowPos(intptr_t hwnd, intptr_t after, int x, int y, int cx, int cy, int flags) { return 1; }

/* The same name gives the same number in every process (0xC000..0xFFFE); a name passed as UTF-16 is
 * read by its low bytes. */
int RegisterWindowMessage(const char *name)
{
    uint32_t h = 5381;
    int wide = name[0] && !name[1];
    for (const char *c = name; *c; c += wide ? 2 : 1) h = h * 33 + (unsigned char)*c;
    return 0xC000 + (int)(h % 0x3FFF);
}
