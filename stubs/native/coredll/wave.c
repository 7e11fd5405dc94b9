/* Stand-in for coredll's wave audio devices (waveIn*, waveOut*), which 017_ProntoLib's SoundRecorder
 * uses. This machine has no sound card: the output device takes the buffers it is given and hands
 * each back (WHDR_DONE) when it would have finished playing, at the format's byte rate times the
 * playback rate; pause, restart and reset act on that clock. The capture device hears silence: it
 * fills each buffer with zero samples in real time. Only callbacks of type CALLBACK_NULL are served
 * (the caller polls the headers' done flags). */
#define _GNU_SOURCE
#include <pthread.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <unistd.h>

#define MMSYSERR_NOERROR 0
#define MMSYSERR_INVALHANDLE 5
#define WHDR_DONE 1
#define WHDR_PREPARED 2
#define WHDR_INQUEUE 0x10
#define WAVEBASE 0x5C000
#define NWAVE 8

typedef struct { uint16_t wFormatTag, nChannels; uint32_t nSamplesPerSec, nAvgBytesPerSec; uint16_t nBlockAlign, wBitsPerSample, cbSize; } WAVEFORMATEX;
typedef struct wavehdr { char *lpData; uint32_t dwBufferLength, dwBytesRecorded; uintptr_t dwUser; uint32_t dwFlags, dwLoops; struct wavehdr *lpNext; uintptr_t reserved; } WAVEHDR;

typedef struct {
    int used, input, started, paused, quit;
    uint32_t rate;              /* playback rate, 16.16 fixed point */
    uint32_t bytes_per_sec;
    WAVEHDR *queue[64];
    int count;
    pthread_t thread;
} wave;

static wave waves[NWAVE];
static pthread_mutex_t mx = PTHREAD_MUTEX_INITIALIZER;

static wave *get(intptr_t h)
{
    h = (int32_t)h;
    return h >= WAVEBASE && h < WAVEBASE + NWAVE && waves[h - WAVEBASE].used ? &waves[h - WAVEBASE] : NULL;
}

static void done(wave *w, int full)
{
    WAVEHDR *hdr = w->queue[0];
    if (w->input && full) memset(hdr->lpData, 0, hdr->dwBufferLength);
    if (w->input) hdr->dwBytesRecorded = full ? hdr->dwBufferLength : 0;
    hdr->dwFlags = (hdr->dwFlags & ~WHDR_INQUEUE) | WHDR_DONE;
    memmove(w->queue, w->queue + 1, --w->count * sizeof w->queue[0]);
}

/* Runs the device clock: the first buffer of the queue is done when its time has passed. */
static void *run(void *arg)
{
    wave *w = arg;
    double elapsed = 0;         /* seconds the first buffer has been playing or recording */
    pthread_mutex_lock(&mx);
    while (!w->quit) {
        if (!w->count) elapsed = 0;
        if (w->count && w->started && !w->paused) {
            double speed = w->input ? 1 : w->rate / 65536.0;
            double need = (double)w->queue[0]->dwBufferLength / (w->bytes_per_sec ? w->bytes_per_sec : 1) / (speed > 0 ? speed : 1);
            if (elapsed >= need) { done(w, 1); elapsed = 0; continue; }
            elapsed += 0.01;
        }
        pthread_mutex_unlock(&mx);
        usleep(10000);
        pthread_mutex_lock(&mx);
    }
    pthread_mutex_unlock(&mx);
    return NULL;
}

static int open_dev(intptr_t *h, const WAVEFORMATEX *fmt, int input)
{
    pthread_mutex_lock(&mx);
    for (int i = 0; i < NWAVE; i++)
        if (!waves[i].used) {
            wave *w = &waves[i];
            memset(w, 0, sizeof *w);
            w->used = 1;
            w->input = input;
            w->started = !input;
            w->rate = 0x10000;
            w->bytes_per_sec = fmt ? fmt->nAvgBytesPerSec : 0;
            pthread_create(&w->thread, NULL, run, w);
            *h = WAVEBASE + i;
            pthread_mutex_unlock(&mx);
            return MMSYSERR_NOERROR;
        }
    pthread_mutex_unlock(&mx);
    return 4;   /* MMSYSERR_ALLOCATED */
}

static int close_dev(intptr_t h)
{
    pthread_mutex_lock(&mx);
    wave *w = get(h);
    if (!w) { pthread_mutex_unlock(&mx); return MMSYSERR_INVALHANDLE; }
    w->quit = 1;
    pthread_mutex_unlock(&mx);
    pthread_join(w->thread, NULL);
    pthread_mutex_lock(&mx);
    w->used = 0;
    pthread_mutex_unlock(&mx);
    return MMSYSERR_NOERROR;
}

static int add(intptr_t h, WAVEHDR *hdr)
{
    pthread_mutex_lock(&mx);
    wave *w = get(h);
    int r = MMSYSERR_INVALHANDLE;
    if (w && w->count < 64) {
        hdr->dwFlags = (hdr->dwFlags & ~WHDR_DONE) | WHDR_INQUEUE;
        hdr->dwBytesRecorded = 0;
        w->queue[w->count++] = hdr;
        r = MMSYSERR_NOERROR;
    }
    pthread_mutex_unlock(&mx);
    return r;
}

static int set(intptr_t h, int what, int value)
{
    pthread_mutex_lock(&mx);
    wave *w = get(h);
    if (w) switch (what) {
    case 0: w->started = value; break;
    case 1: w->paused = value; break;
    case 2: while (w->count) done(w, 0); w->paused = 0; break;
    case 3: w->rate = (uint32_t)value; break;
    }
    pthread_mutex_unlock(&mx);
    return w ? MMSYSERR_NOERROR : MMSYSERR_INVALHANDLE;
}

static int prepare(WAVEHDR *hdr) { hdr->dwFlags |= WHDR_PREPARED; return MMSYSERR_NOERROR; }

int waveOutOpen(intptr_t *h, uint32_t dev, const WAVEFORMATEX *fmt, uintptr_t cb, uintptr_t inst, uint32_t flags) { return open_dev(h, fmt, 0); }
int waveOutClose(intptr_t h) { return close_dev(h); }
int waveOutPrepareHeader(intptr_t h, WAVEHDR *hdr, uint32_t size) { return prepare(hdr); }
int waveOutWrite(intptr_t h, WAVEHDR *hdr, uint32_t size) { return add(h, hdr); }
int waveOutPause(intptr_t h) { return set(h, 1, 1); }
int waveOutRestart(intptr_t h) { return set(h, 1, 0); }
int waveOutReset(intptr_t h) { return set(h, 2, 0); }
int waveOutSetPlaybackRate(intptr_t h, uint32_t rate) { return set(h, 3, (int)rate); }

int waveInOpen(intptr_t *h, uint32_t dev, const WAVEFORMATEX *fmt, uintptr_t cb, uintptr_t inst, uint32_t flags) { return open_dev(h, fmt, 1); }
int waveInClose(intptr_t h) { return close_dev(h); }
int waveInPrepareHeader(intptr_t h, WAVEHDR *hdr, uint32_t size) { return prepare(hdr); }
int waveInAddBuffer(intptr_t h, WAVEHDR *hdr, uint32_t size) { return add(h, hdr); }
int waveInStart(intptr_t h) { return set(h, 0, 1); }
int waveInReset(intptr_t h) { return set(h, 2, 0); }
