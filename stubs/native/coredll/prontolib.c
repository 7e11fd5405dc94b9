/* Stand-in for the coredll functions that 017_ProntoLib declares, apart from the message queues and
 * window messages (msgqueue.c, window.c). Events (CreateEvent, EventModify, waits) really block and
 * wake; WaitForMultipleObjects waits on events and queues alike. Device files ("PTO0:", "BTD0:",
 * "COM6:", ...) open as handles; the input driver PTO0: keeps what its SET controls write for the
 * matching GET, a port made by RegisterDevice reports its RFCOMM channel, and the Bluetooth HID driver
 * BHI0: hands its connects and disconnects to the btdrt stand-in. The rest answers plain
 * success values: no process is started, no sound is played, no dial-up connection exists. */
#define _GNU_SOURCE
#include <errno.h>
#include <poll.h>
#include <pthread.h>
#include <signal.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <time.h>
#include <unistd.h>
#include "sibling.h"

#define WAIT_OBJECT_0 0
#define WAIT_TIMEOUT 258
#define WAIT_FAILED -1
#define EVBASE 0x52000
#define DEVBASE 0x53000
#define NEV 256
#define NDEV 64

int WaitForSingleObject(intptr_t h, int32_t ms) __attribute__((weak));

static pthread_mutex_t mx = PTHREAD_MUTEX_INITIALIZER;
static int last_error;

/* ---- events ---- */
typedef struct { int used, manual, set; } event;
static event evs[NEV];

static event *ev(intptr_t h)
{
    h = (int32_t)h;
    return h >= EVBASE && h < EVBASE + NEV && evs[h - EVBASE].used ? &evs[h - EVBASE] : NULL;
}

intptr_t CreateEvent(void *attr, int manual, int initial, void *name)
{
    pthread_mutex_lock(&mx);
    for (int i = 0; i < NEV; i++)
        if (!evs[i].used) {
            evs[i] = (event){ 1, manual, initial };
            pthread_mutex_unlock(&mx);
            return EVBASE + i;
        }
    pthread_mutex_unlock(&mx);
    return 0;
}

/* func: 1 pulse, 2 reset, 3 set */
int EventModify(intptr_t h, int func)
{
    pthread_mutex_lock(&mx);
    event *e = ev(h);
    if (e) {
        e->set = func != 2;
        if (func == 1) {
            /* a pulse releases the waiters that are there now, then the event is reset */
            pthread_mutex_unlock(&mx);
            usleep(10000);
            pthread_mutex_lock(&mx);
            if ((e = ev(h))) e->set = 0;
        }
    }
    pthread_mutex_unlock(&mx);
    return e != NULL;
}

static long long now_ms(void)
{
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return t.tv_sec * 1000LL + t.tv_nsec / 1000000;
}

/* Waits for an event of this file (called by WaitForSingleObject); other handles are signalled.
 * A signal to the waiting thread (the runtime's, e.g. to end the thread) ends the wait early as a
 * timeout, so that the caller returns to managed code. Signals are held between the sleeps, so one
 * that comes while the event is checked ends the next sleep instead of being missed. */
int ce_wait_handle(intptr_t h, int ms)
{
    long long end = ms < 0 ? -1 : now_ms() + ms;
    sigset_t all, old;
    sigfillset(&all);
    pthread_sigmask(SIG_BLOCK, &all, &old);
    pthread_mutex_lock(&mx);
    event *e = ev(h);
    int r = WAIT_OBJECT_0;
    if (e) {
        while ((e = ev(h)) && !e->set) {
            if (end >= 0 && now_ms() >= end) { r = WAIT_TIMEOUT; break; }
            pthread_mutex_unlock(&mx);
            struct timespec t = { 0, 5000000 };
            int interrupted = ppoll(NULL, 0, &t, &old) < 0 && errno == EINTR;
            pthread_mutex_lock(&mx);
            if (interrupted) { r = WAIT_TIMEOUT; break; }
        }
        if (!e) r = WAIT_FAILED;
        else if (r == WAIT_OBJECT_0 && !e->manual) e->set = 0;
    }
    pthread_mutex_unlock(&mx);
    pthread_sigmask(SIG_SETMASK, &old, NULL);
    return r;
}

static int wait1(intptr_t h, int ms)
{
    return WaitForSingleObject ? WaitForSingleObject(h, ms) : ce_wait_handle(h, ms);
}

/* Runs with signals held; they are let in only while it sleeps, as in ce_wait_handle. */
static int wait_many(int n, intptr_t *h, int all, long long end, sigset_t *sleep_mask)
{
    for (;;) {
        int done = 0;
        for (int i = 0; i < n; i++) {
            int r = wait1(h[i], 0);
            if (r == WAIT_FAILED) return WAIT_FAILED;
            if (r == WAIT_OBJECT_0) {
                if (!all) return WAIT_OBJECT_0 + i;
                done++;
            }
        }
        if (all && done == n) return WAIT_OBJECT_0;
        if (end >= 0 && now_ms() >= end) return WAIT_TIMEOUT;
        struct timespec t = { 0, 10000000 };
        if (ppoll(NULL, 0, &t, sleep_mask) < 0 && errno == EINTR) return WAIT_TIMEOUT;   /* interrupted, as above */
    }
}

/* Handles come as an array of pointer-sized or of 32-bit values (both are declared). */
int WaitForMultipleObjects(int n, void *handles, int all, int32_t ms)
{
    intptr_t h[64];
    int64_t *wide = handles;
    int narrow = n > 1 && (wide[0] >> 32) != 0;
    if (n > 64) n = 64;
    for (int i = 0; i < n; i++) h[i] = narrow ? ((int32_t *)handles)[i] : (intptr_t)wide[i];
    sigset_t sigs, old;
    sigfillset(&sigs);
    pthread_sigmask(SIG_BLOCK, &sigs, &old);
    int r = wait_many(n, h, all, ms < 0 ? -1 : now_ms() + ms, &old);
    pthread_sigmask(SIG_SETMASK, &old, NULL);
    return r;
}

/* ---- device files ---- */
typedef struct { int used; char name[32]; } device;
static device devs[NDEV];
typedef struct { int code; int len; unsigned char data[512]; } control;
static control pto[8];          /* input driver PTO0: SET x+1 stores what GET x answers */
typedef struct { char name[32]; int channel; } port;
static port ports[32];          /* ports made by RegisterDevice */

static device *dev(intptr_t h)
{
    h = (int32_t)h;
    return h >= DEVBASE && h < DEVBASE + NDEV && devs[h - DEVBASE].used ? &devs[h - DEVBASE] : NULL;
}

intptr_t CreateFile(const char *name, int access, int share, void *sa, int disposition, int flags, void *tmpl)
{
    size_t l = name ? strlen(name) : 0;
    if (!l || l >= 32 || name[l - 1] != ':') { last_error = 2; return -1; }
    pthread_mutex_lock(&mx);
    for (int i = 0; i < NDEV; i++)
        if (!devs[i].used) {
            devs[i].used = 1;
            strcpy(devs[i].name, name);
            pthread_mutex_unlock(&mx);
            return DEVBASE + i;
        }
    pthread_mutex_unlock(&mx);
    return -1;
}

int CloseHandle(intptr_t h)
{
    pthread_mutex_lock(&mx);
    event *e = ev(h);
    device *d = dev(h);
    if (e) e->used = 0;
    if (d) d->used = 0;
    pthread_mutex_unlock(&mx);
    return 1;
}

static control *pto_control(int code)
{
    for (int i = 0; i < 8; i++)
        if (pto[i].code == code || !pto[i].code) { pto[i].code = code; return &pto[i]; }
    return NULL;
}

#define IOCTL_BLUETOOTH_GET_RFCOMM_CHANNEL 0x1B0060

int DeviceIoControl(intptr_t h, int code, void *in, int inlen, void *out, int outlen, int *ret, void *ov)
{
    pthread_mutex_lock(&mx);
    device *d = dev(h);
    int n = 0;
    if (d && !strcmp(d->name, "PTO0:")) {
        /* GET/SET pairs: keyboard mode 4/5, scan-code notification 11/12, routing 13/14,
         * potentiometer-to-volume table 512/513 */
        int get = code == 5 || code == 12 || code == 14 || code == 513 ? code - 1 : 0;
        control *c;
        if (get && in && (c = pto_control(get))) {
            c->len = inlen < 512 ? inlen : 512;
            memcpy(c->data, in, c->len);
        } else if ((code == 4 || code == 11 || code == 13 || code == 512) && out && (c = pto_control(code))) {
            n = c->len < outlen ? c->len : outlen;
            memcpy(out, c->data, n);
        }
    } else if (d && !strcmp(d->name, "BHI0:") && (code == 1 || code == 3) && in && inlen >= 8) {
        /* the Bluetooth HID driver: connect (1) and disconnect (3) a peer, whose link the stack keeps */
        int (*link)(void *, int) = (int (*)(void *, int))sibling("btdrt", "BthStubLink");
        if (link) link(in, code == 1);
    } else if (d && code == IOCTL_BLUETOOTH_GET_RFCOMM_CHANNEL && out && outlen >= 4) {
        for (int i = 0; i < 32; i++)
            if (!strcmp(ports[i].name, d->name)) { *(int32_t *)out = ports[i].channel; n = 4; }
    }
    pthread_mutex_unlock(&mx);
    if (ret) *ret = n;
    return d != NULL;
}

/* A driver instance; a port of btd.dll keeps its RFCOMM channel (first field of its parameters). */
intptr_t RegisterDevice(const char *prefix, int index, const char *lib, void *param)
{
    static int next = 1;
    if (prefix && lib && !strcasecmp(lib, "btd.dll") && param) {
        char name[32];
        snprintf(name, sizeof name, "%s%d:", prefix, index);
        pthread_mutex_lock(&mx);
        for (int i = 0; i < 32; i++)
            if (!ports[i].name[0] || !strcmp(ports[i].name, name)) {
                strcpy(ports[i].name, name);
                ports[i].channel = *(int32_t *)param;
                break;
            }
        pthread_mutex_unlock(&mx);
    }
    return 0x54000 + next++;
}

int DeregisterDevice(intptr_t h) { return 1; }
intptr_t ActivateDeviceEx(const char *key, void *regs, int n, const char *param) { return 0x55001; }
int DeactivateDevice(intptr_t h) { return 1; }
intptr_t GetServiceHandle(const char *prefix, void *dll, void *buf) { return 0x56001; }
int DeregisterService(intptr_t h) { return 1; }
intptr_t RequestBluetoothNotifications(int classes, intptr_t queue) { return 0x57001; }
int StopBluetoothNotifications(intptr_t h) { return 1; }

/* ---- system ---- */
uint32_t GetTickCount(void) { return (uint32_t)now_ms(); }
void Sleep(uint32_t ms) { usleep(ms * 1000); }
int GetLastError(void) { return last_error; }
int GwesPowerOffSystem(void) { return 1; }

typedef struct { intptr_t hProcess, hThread; int32_t pid, tid; } PROCESS_INFORMATION;
/* ActiveSync (repllog.exe) runs as a thread with its window "ReplLog" until that gets WM_CLOSE; the
 * OpenNETCF stand-in lists its link. Other device programs (rnaapp.exe) are not on this machine: their
 * start is answered. */
intptr_t CreateMessageWindow(void *proc, int notice);
int PeekMessage(void *m, intptr_t hwnd, int32_t min, int32_t max, int32_t remove);
intptr_t DispatchMessage(void *m);
int DestroyWindow(intptr_t hwnd);
int IsWindow(intptr_t hwnd);
static intptr_t repllog_wnd;

static intptr_t repllog_proc(intptr_t hwnd, int32_t msg, intptr_t w, intptr_t l)
{
    if (msg == 0x10) DestroyWindow(hwnd);   /* WM_CLOSE */
    return 0;
}

static void *repllog(void *started)
{
    intptr_t m[8], hwnd = CreateMessageWindow(repllog_proc, 0);
    __atomic_store_n((intptr_t *)started, hwnd, __ATOMIC_RELEASE);
    while (IsWindow(hwnd)) {
        while (PeekMessage(m, 0, 0, 0, 1)) DispatchMessage(m);
        usleep(20000);
    }
    return NULL;
}

intptr_t FindWindow(const char *cls, const void *title)
{
    return cls && !strcmp(cls, "ReplLog") && IsWindow(repllog_wnd) ? repllog_wnd : 0;
}

int CreateProcessW(const char *app, const void *cmd, void *pa, void *ta, int inherit, int flags,
                   void *env, void *dir, void *si, PROCESS_INFORMATION *pi)
{
    pthread_t t;
    intptr_t hwnd = 0;
    if (app && !strcasecmp(app, "repllog.exe") && !pthread_create(&t, NULL, repllog, &hwnd)) {
        pthread_detach(t);
        while (!__atomic_load_n(&hwnd, __ATOMIC_ACQUIRE)) usleep(1000);
        repllog_wnd = hwnd;
    }
    if (pi) *pi = (PROCESS_INFORMATION){ 0x58001, 0x58002, 1, 1 };
    return 1;
}

/* ---- sound ---- */
int PlaySound(const void *name, intptr_t module, int flags) { return 1; }
int waveOutSetVolume(intptr_t hwo, uint32_t v) { return 0; }

/* ---- keyboard ---- */
typedef struct { int32_t delay, rate, ndelays, nrates; } KBDI_AUTOREPEAT_INFO;
static int32_t layout = 0x0407;
int MapVirtualKey(int code, int mode) { return mode == 2 && code >= 0x30 && code <= 0x5A ? code : 0; }
int GetKeyboardLayout(int thread) { return layout; }
int ActivateKeyboardLayout(int hkl, int flags) { int old = layout; layout = hkl; return old; }
int KeybdGetDeviceInfo(int id, KBDI_AUTOREPEAT_INFO *info)
{
    if (id != 1 || !info) return 0;
    *info = (KBDI_AUTOREPEAT_INFO){ 500, 20, 0, 0 };
    return 1;
}
void NotifyWinUserSystem(int ev) { }

/* ---- C runtime ---- */
uint16_t *_wcsdup(const char *s)
{
    size_t n = strlen(s);
    uint16_t *w = malloc((n + 1) * 2);
    for (size_t i = 0; w && i <= n; i++) w[i] = (unsigned char)s[i];
    return w;
}
