/* Stand-in for coredll's device power functions SetDevicePower and GetDevicePower: the power state
 * (D0 on ... D4 off) of each named device is kept, so that switching a device (e.g. the Wi-Fi adapter
 * "{98C5250D-...}\BGW1") is seen by whoever asks for its state. A device never set is off (D4).
 * Names may come as 8-bit or UTF-16 strings; they are compared as ASCII. */
#include <string.h>
#include <pthread.h>

#define MAX_DEVICES 32
static char names[MAX_DEVICES][128];
static int states[MAX_DEVICES];
static int count;
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;

static void ascii(const void *device, char *out)
{
    const unsigned char *p = device;
    int wide = p[0] && !p[1], i = 0;
    while (i < 127 && *p) { out[i++] = *p; p += wide ? 2 : 1; }
    out[i] = 0;
}

static int find(const char *name, int create)
{
    for (int i = 0; i < count; i++) if (!strcmp(names[i], name)) return i;
    if (!create || count == MAX_DEVICES) return -1;
    strcpy(names[count], name);
    states[count] = 4;
    return count++;
}

int SetDevicePower(const void *device, int flags, int state)
{
    char name[128];
    ascii(device, name);
    pthread_mutex_lock(&lock);
    int i = find(name, 1);
    if (i >= 0) states[i] = state;
    pthread_mutex_unlock(&lock);
    return i >= 0 ? 0 : 1;
}

int GetDevicePower(const void *device, int flags, int *state)
{
    char name[128];
    ascii(device, name);
    pthread_mutex_lock(&lock);
    int i = find(name, 0);
    *state = i >= 0 ? states[i] : 4;
    pthread_mutex_unlock(&lock);
    return 0;
}
