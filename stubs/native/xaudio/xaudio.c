/* Stand-in for the xaudio.dll MP3 decoder that 017_ProntoLib's Mp3Player drives. There is no audio
 * output here: a player opens the file, "plays" it in real time for the duration its first MPEG
 * frame header gives (bit rate over file size), and posts its notifications to the player's window
 * (0x9000 + message code: player state playing/paused/stopped/end of stream, input position and
 * timecode once a second) through the coredll stand-in's PostMessage. Volume, equalizer and modes
 * are kept and answered. */
#define _GNU_SOURCE
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <time.h>
#include <unistd.h>
#include "sibling.h"

enum { CMD_PLAY = 4, CMD_PAUSE = 5, CMD_STOP = 6, CMD_SEEK = 7, CMD_INPUT_OPEN = 8, CMD_INPUT_CLOSE = 9,
       SET_INPUT_POSITION_RANGE = 42, NOTIFY_PLAYER_STATE = 73, NOTIFY_INPUT_POSITION = 80,
       NOTIFY_INPUT_TIMECODE = 82, NOTIFY_ERROR = 115 };
enum { STOPPED, PLAYING, PAUSED, EOS };

typedef struct {
    intptr_t hwnd;
    int state, range, open, quit;
    long long length_ms, pos_ms;   /* duration and position of the open file */
    pthread_t thread;
    pthread_mutex_t mx;
} player;

/* A player handle is a number (the declaration takes a 32-bit value): index + 1 in this table. */
static player *players[64];

static player *get(int h) { return h > 0 && h <= 64 ? players[h - 1] : NULL; }

static void post(player *p, int code, intptr_t w, intptr_t l)
{
    static int (*pm)(intptr_t, int32_t, intptr_t, intptr_t);
    if (!pm) pm = sibling("coredll", "PostMessage");
    if (pm && p->hwnd) pm(p->hwnd, 0x9000 + code, w, l);
}

static void set_state(player *p, int s) { p->state = s; post(p, NOTIFY_PLAYER_STATE, s, 0); }

/* Duration from the first frame header of an MPEG-1 layer III file, after an ID3v2 tag. */
static long long duration_ms(const char *devname)
{
    char name[4096];
    snprintf(name, sizeof name, "%s", devname);
    for (char *c = name; *c; c++) if (*c == '\\') *c = '/';   /* device paths use backslashes */
    static const int kbps[16] = { 0, 32, 40, 48, 56, 64, 80, 96, 112, 128, 160, 192, 224, 256, 320, 0 };
    struct stat st;
    unsigned char b[10];
    FILE *f = fopen(name, "rb");
    if (!f || stat(name, &st)) { if (f) fclose(f); return -1; }
    long start = 0;
    if (fread(b, 1, 10, f) == 10 && !memcmp(b, "ID3", 3))
        start = 10 + ((b[6] & 127) << 21 | (b[7] & 127) << 14 | (b[8] & 127) << 7 | (b[9] & 127));
    int rate = 128, c, prev = 0;
    fseek(f, start, SEEK_SET);
    while ((c = fgetc(f)) != EOF) {
        if (prev == 0xFF && (c & 0xE0) == 0xE0) {
            int h = fgetc(f);
            if (h != EOF && kbps[h >> 4]) { rate = kbps[h >> 4]; break; }
        }
        prev = c;
    }
    fclose(f);
    return (long long)(st.st_size - start) * 8 / rate;
}

static void *run(void *arg)
{
    player *p = arg;
    int tick = 0;
    pthread_mutex_lock(&p->mx);
    while (!p->quit) {
        if (p->state == PLAYING) {
            if (p->pos_ms >= p->length_ms) {
                p->pos_ms = p->length_ms;
                set_state(p, EOS);
            } else if (++tick % 10 == 0) {
                long long s = p->pos_ms / 1000;
                post(p, NOTIFY_INPUT_POSITION, p->length_ms ? p->pos_ms * p->range / p->length_ms : 0, p->range);
                post(p, NOTIFY_INPUT_TIMECODE, s / 3600 | (s / 60 % 60) << 8 | (s % 60) << 16 | (p->pos_ms % 1000 / 10) << 24, 0);
            }
            p->pos_ms += 100;
        }
        pthread_mutex_unlock(&p->mx);
        usleep(100000);
        pthread_mutex_lock(&p->mx);
    }
    pthread_mutex_unlock(&p->mx);
    return NULL;
}

int player_new(int *out, intptr_t *hwnd)
{
    int h = 0;
    while (h < 64 && players[h]) h++;
    if (h == 64) return -1;
    player *p = calloc(1, sizeof *p);
    players[h] = p;
    p->hwnd = hwnd ? *hwnd : 0;
    p->range = 100;
    pthread_mutex_init(&p->mx, NULL);
    pthread_create(&p->thread, NULL, run, p);
    *out = h + 1;
    return 0;
}

int player_delete(int h)
{
    player *p = get(h);
    if (!p) return -1;
    players[h - 1] = NULL;
    pthread_mutex_lock(&p->mx);
    p->quit = 1;
    pthread_mutex_unlock(&p->mx);
    pthread_join(p->thread, NULL);
    free(p);
    return 0;
}

int control_message_send_N(int h, int code)
{
    player *p = get(h);
    if (!p) return -1;
    pthread_mutex_lock(&p->mx);
    switch (code) {
    case CMD_PLAY: if (p->open && p->state != PLAYING) set_state(p, PLAYING); break;
    case CMD_PAUSE: if (p->state == PLAYING) set_state(p, PAUSED); break;
    case CMD_STOP: if (p->state != STOPPED) { p->pos_ms = 0; set_state(p, STOPPED); } break;
    case CMD_INPUT_CLOSE: p->open = 0; break;
    }
    pthread_mutex_unlock(&p->mx);
    return 0;
}

int control_message_send_S(int h, int code, const char *text)
{
    player *p = get(h);
    if (!p) return -1;
    pthread_mutex_lock(&p->mx);
    if (code == CMD_INPUT_OPEN) {
        long long d = duration_ms(text);
        p->open = d >= 0;
        p->length_ms = d;
        p->pos_ms = 0;
        if (d < 0) post(p, NOTIFY_ERROR, 0, 0);
    }
    pthread_mutex_unlock(&p->mx);
    return 0;
}

int control_message_send_I(int h, int code, int v)
{
    player *p = get(h);
    if (!p) return -1;
    if (code == SET_INPUT_POSITION_RANGE && v > 0) p->range = v;
    return 0;
}

int control_message_send_II(int h, int code, int v1, int v2)
{
    player *p = get(h);
    if (!p) return -1;
    pthread_mutex_lock(&p->mx);
    if (code == CMD_SEEK && v2 > 0) p->pos_ms = p->length_ms * v1 / v2;
    pthread_mutex_unlock(&p->mx);
    return 0;
}

int control_message_send_III(int h, int code, int v1, int v2, int v3) { return get(h) ? 0 : -1; }
