/* Stand-in for coredll's point-to-point message queues: CreateMsgQueue, WriteMsgQueue, ReadMsgQueue,
 * CloseMsgQueue, and WaitForSingleObject on a queue handle. Messages are really
 * passed, also between processes: a named queue is a folder /tmp/ntmq/<name> with one file per
 * message, taken oldest first. The queue lives while any process holds a handle of that name (each
 * handle holds a shared flock on /tmp/ntmq/<name>.lock); the first handle clears what an earlier run
 * left, the last one removes the messages. A handle is a small number (0x51000 + n).
 * WaitForSingleObject of any other handle asks ce_wait_handle, if another file of this folder defines
 * it, and otherwise answers WAIT_OBJECT_0. */
#define _GNU_SOURCE
#include <dirent.h>
#include <errno.h>
#include <fcntl.h>
#include <poll.h>
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/eventfd.h>
#include <sys/file.h>
#include <sys/inotify.h>
#include <sys/stat.h>
#include <time.h>
#include <unistd.h>

#define QDIR "/tmp/ntmq"
#define QBASE 0x51000
#define NQ 256
#define WAIT_OBJECT_0 0
#define WAIT_TIMEOUT 258
#define WAIT_FAILED -1
#define ERROR_INSUFFICIENT_BUFFER 122
#define ERROR_TIMEOUT 1460

typedef struct { uint32_t dwSize, dwFlags, dwMaxMessages, cbMaxMessage; int32_t bReadAccess; } MSGQUEUEOPTIONS;
typedef struct { int used, closed, waiters, read, lockfd, ino, wake; uint32_t max, maxlen; char dir[256]; } queue;

int ce_wait_handle(intptr_t h, int ms) __attribute__((weak));

static queue qs[NQ];
static pthread_mutex_t qmx = PTHREAD_MUTEX_INITIALIZER;
static unsigned counter;

static queue *get(intptr_t h)
{
    h = (int32_t)h;
    return h >= QBASE && h < QBASE + NQ && qs[h - QBASE].used ? &qs[h - QBASE] : NULL;
}

static int isdata(const struct dirent *e) { return e->d_name[0] != '.'; }

/* Messages waiting, oldest first in *list when it is given. */
static int count(queue *q, struct dirent ***list)
{
    struct dirent **l;
    int n = scandir(q->dir, &l, isdata, alphasort);
    if (n < 0) return 0;
    if (list) *list = l;
    else {
        for (int i = 0; i < n; i++) free(l[i]);
        free(l);
    }
    return n;
}

static void clear(queue *q)
{
    struct dirent **l;
    char f[512];
    int n = scandir(q->dir, &l, NULL, alphasort);
    for (int i = 0; i < n; i++) {
        snprintf(f, sizeof(f), "%s/%s", q->dir, l[i]->d_name);
        if (strcmp(l[i]->d_name, ".") && strcmp(l[i]->d_name, "..")) unlink(f);
        free(l[i]);
    }
    if (n >= 0) free(l);
}

static long long now_ms(void)
{
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return t.tv_sec * 1000LL + t.tv_nsec / 1000000;
}

/* Waits until the folder changes, the handle is closed or the time is up; 0 when it is up. */
static int await(queue *q, long long end)
{
    char buf[4096];
    int ms = end < 0 ? -1 : (int)(end - now_ms());
    if (end >= 0 && ms <= 0) return 0;
    struct pollfd p[2] = { { q->ino, POLLIN, 0 }, { q->wake, POLLIN, 0 } };
    int r = poll(p, 2, ms > 200 || ms < 0 ? 200 : ms);
    while (read(q->ino, buf, sizeof(buf)) > 0) ;
    return r >= 0 || errno == EINTR;
}

intptr_t CreateMsgQueue(const char *name, MSGQUEUEOPTIONS *o)
{
    char nm[200] = "";
    char lock[300];
    int wide = name && name[0] && !name[1], k = 0;
    pthread_mutex_lock(&qmx);
    if (!name || !name[0]) snprintf(nm, sizeof(nm), ".anon-%d-%u", getpid(), ++counter);
    else
        for (const char *c = name; *c && k < 190; c += wide ? 2 : 1) nm[k++] = *c == '/' ? '_' : *c;
    int i = 0;
    while (i < NQ && qs[i].used) i++;
    if (i == NQ) {
        pthread_mutex_unlock(&qmx);
        return 0;
    }
    queue *q = &qs[i];
    memset(q, 0, sizeof(*q));
    q->used = 1;
    pthread_mutex_unlock(&qmx);
    mkdir(QDIR, 0777);
    chmod(QDIR, 0777);
    snprintf(q->dir, sizeof(q->dir), QDIR "/%s", nm);
    snprintf(lock, sizeof(lock), "%s.lock", q->dir);
    q->lockfd = open(lock, O_RDWR | O_CREAT | O_CLOEXEC, 0666);
    if (flock(q->lockfd, LOCK_EX | LOCK_NB) == 0) {
        mkdir(q->dir, 0777);
        clear(q);
    }
    flock(q->lockfd, LOCK_SH);
    mkdir(q->dir, 0777);
    q->read = o ? o->bReadAccess : 1;
    q->max = o ? o->dwMaxMessages : 0;
    q->maxlen = o ? o->cbMaxMessage : 0;
    q->ino = inotify_init1(IN_NONBLOCK | IN_CLOEXEC);
    inotify_add_watch(q->ino, q->dir, IN_CREATE | IN_MOVED_TO | IN_MOVED_FROM | IN_DELETE);
    q->wake = eventfd(0, EFD_NONBLOCK | EFD_CLOEXEC);
    return QBASE + i;
}

static void release(queue *q)
{
    close(q->ino);
    close(q->wake);
    q->used = 0;
}

int CloseMsgQueue(intptr_t h)
{
    pthread_mutex_lock(&qmx);
    queue *q = get(h);
    if (!q || q->closed) {
        pthread_mutex_unlock(&qmx);
        return 0;
    }
    q->closed = 1;
    if (flock(q->lockfd, LOCK_EX | LOCK_NB) == 0) {
        clear(q);
        rmdir(q->dir);
    }
    close(q->lockfd);
    uint64_t one = 1;
    if (write(q->wake, &one, sizeof(one)) < 0) one = 0;
    if (!q->waiters) release(q);
    pthread_mutex_unlock(&qmx);
    return 1;
}

/* Takes a handle for a wait; NULL if it is not a usable queue. */
static queue *enter(intptr_t h)
{
    pthread_mutex_lock(&qmx);
    queue *q = get(h);
    if (q && q->closed) q = NULL;
    if (q) q->waiters++;
    pthread_mutex_unlock(&qmx);
    return q;
}

static void leave(queue *q)
{
    pthread_mutex_lock(&qmx);
    if (--q->waiters == 0 && q->closed) release(q);
    pthread_mutex_unlock(&qmx);
}

int WriteMsgQueue(intptr_t h, const void *data, uint32_t len, int32_t timeout, uint32_t flags)
{
    char tmp[512], f[512];
    queue *q = enter(h);
    if (!q) return 0;
    int ok = 0;
    if (q->maxlen && len > q->maxlen) errno = ERROR_INSUFFICIENT_BUFFER;
    else {
        long long end = timeout < 0 ? -1 : now_ms() + timeout;
        while (!q->closed && q->max && count(q, NULL) >= (int)q->max)
            if (!await(q, end)) break;
        if (q->closed || (q->max && count(q, NULL) >= (int)q->max)) errno = ERROR_TIMEOUT;
        else {
            struct timespec t;
            clock_gettime(CLOCK_REALTIME, &t);
            unsigned n = __sync_add_and_fetch(&counter, 1);
            snprintf(tmp, sizeof(tmp), "%s/.w-%d-%u", q->dir, getpid(), n);
            snprintf(f, sizeof(f), "%s/%011lld%09ld-%07d-%08u-%u", q->dir, (long long)t.tv_sec, t.tv_nsec,
                     getpid(), n, flags);
            FILE *fp = fopen(tmp, "wb");
            if (fp) {
                ok = fwrite(data, 1, len, fp) == len;
                ok = (fclose(fp) == 0) && ok && rename(tmp, f) == 0;
            }
        }
    }
    leave(q);
    return ok;
}

int ReadMsgQueue(intptr_t h, void *buf, uint32_t size, uint32_t *nread, int32_t timeout, uint32_t *flags)
{
    char f[512], mine[512];
    queue *q = enter(h);
    if (!q) return 0;
    long long end = timeout < 0 ? -1 : now_ms() + timeout;
    int ok = 0;
    while (!q->closed && !ok) {
        struct dirent **l;
        int n = count(q, &l);
        for (int i = 0; i < n; i++) {
            if (!ok) {
                snprintf(f, sizeof(f), "%s/%s", q->dir, l[i]->d_name);
                snprintf(mine, sizeof(mine), "%s/.r-%d-%u", q->dir, getpid(), __sync_add_and_fetch(&counter, 1));
                if (rename(f, mine) == 0) {
                    FILE *fp = fopen(mine, "rb");
                    size_t got = fp ? fread(buf, 1, size, fp) : 0;
                    if (fp) fclose(fp);
                    unlink(mine);
                    if (nread) *nread = (uint32_t)got;
                    if (flags) *flags = (uint32_t)strtoul(strrchr(l[i]->d_name, '-') + 1, NULL, 10);
                    ok = 1;
                }
            }
            free(l[i]);
        }
        if (n > 0) free(l);
        if (!ok && !await(q, end)) break;
    }
    if (!ok) errno = ERROR_TIMEOUT;
    leave(q);
    return ok;
}

/* A reader's handle is signalled while a message waits, a writer's while there is room. */
int WaitForSingleObject(intptr_t h, int32_t ms)
{
    if ((int32_t)h == 0 || ((int32_t)h >= QBASE && (int32_t)h < QBASE + NQ && !get(h))) return WAIT_FAILED;
    if (!get(h)) return ce_wait_handle ? ce_wait_handle(h, ms) : WAIT_OBJECT_0;
    queue *q = enter(h);
    if (!q) return WAIT_FAILED;
    long long end = ms < 0 ? -1 : now_ms() + ms;
    int r = WAIT_TIMEOUT;
    for (;;) {
        if (q->closed) { r = WAIT_FAILED; break; }
        int n = count(q, NULL);
        if (q->read ? n > 0 : (!q->max || n < (int)q->max)) { r = WAIT_OBJECT_0; break; }
        if (!await(q, end)) break;
    }
    leave(q);
    return r;
}
