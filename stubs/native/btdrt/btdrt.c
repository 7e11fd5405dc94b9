/* Stand-in for the Bluetooth stack's btdrt.dll that 017_ProntoLib calls. The radio runs while
 * ProntoHelpers' BTHPower has it powered (as at start); an inquiry
 * finds the peers listed in btdrt.peers beside this library ($PRONTO_BT_PEERS overrides), one per
 * line: "<address, 12 hex digits> <class of device, hex> <name>". Name and class queries answer from
 * the same list; pairing, PINs, connections, roles and link policies are kept per peer; the scan
 * mask and authentication setting keep what is written. A HID connection
 * (the HID driver, see coredll) makes the peer's baseband link, as a real stack does. */
#define _GNU_SOURCE
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include "sibling.h"

#define ERROR_SUCCESS 0
#define ERROR_NOT_FOUND 1168
#define ERROR_SERVICE_NOT_ACTIVE 1062

typedef struct { int32_t sap; int16_t nap, dummy; } BT_ADDR;
typedef struct {
    BT_ADDR ba; int32_t cod; int16_t clock_offset;
    uint8_t page_scan_mode, page_scan_period_mode, page_scan_repetition_mode, dummy1;
    int16_t dummy2; int32_t dummy3;
} BTHINQUIRYRESULT;
typedef struct { int32_t hConnection, dummy; BT_ADDR baAddress; int32_t cDataPacketsPending, flags; } BASEBAND_CONNECTION;

typedef struct { int64_t addr; int32_t cod; char name[248]; int16_t policy, role; uint16_t conn; int paired; } peer;
static peer peers[64];
static int npeers = -1;
static pthread_mutex_t mx = PTHREAD_MUTEX_INITIALIZER;
static int32_t local_cod = 0x120114;
static uint8_t scan_mask = 3, auth_enable;
static int16_t page_timeout = 0x2000;

static int64_t addr64(const BT_ADDR *a) { return (int64_t)(uint16_t)a->nap << 32 | (uint32_t)a->sap; }

static void load(void)
{
    if (npeers >= 0) return;
    npeers = 0;
    FILE *f = sibling_file("PRONTO_BT_PEERS", "btdrt.peers");
    char line[512];
    while (f && npeers < 64 && fgets(line, sizeof line, f)) {
        peer *p = &peers[npeers];
        unsigned long long a;
        unsigned cod;
        int used = 0;
        if (line[0] == '#' || sscanf(line, "%llx %x %n", &a, &cod, &used) < 2) continue;
        memset(p, 0, sizeof *p);
        p->addr = (int64_t)a;
        p->cod = (int32_t)cod;
        snprintf(p->name, sizeof p->name, "%s", line + used);
        p->name[strcspn(p->name, "\r\n")] = 0;
        p->policy = 0x0F;
        npeers++;
    }
    if (f) fclose(f);
}

static peer *find(const BT_ADDR *a)
{
    load();
    for (int i = 0; i < npeers; i++)
        if (peers[i].addr == addr64(a)) return &peers[i];
    return NULL;
}

static peer *by_handle(uint16_t h)
{
    load();
    for (int i = 0; i < npeers; i++)
        if (h && peers[i].conn == h) return &peers[i];
    return NULL;
}

/* whether the radio is powered (ProntoHelpers' BTHPower) */
static int powered(void)
{
    int (*state)(void) = (int (*)(void))sibling("ProntoHelpers", "BTHPowerState");
    return !state || state();
}

int BthReadLocalAddr(BT_ADDR *a)
{
    if (!powered()) return ERROR_SERVICE_NOT_ACTIVE;
    if (a) *a = (BT_ADDR){ 0x01A2B3C4, 0x0016, 0 };
    return ERROR_SUCCESS;
}
int BthReadCOD(int32_t *cod) { *cod = local_cod; return ERROR_SUCCESS; }
int BthReadScanEnableMask(uint8_t *m) { *m = scan_mask; return ERROR_SUCCESS; }
int BthWriteScanEnableMask(uint8_t m) { scan_mask = m; return ERROR_SUCCESS; }
int BthReadAuthenticationEnable(uint8_t *ae) { *ae = auth_enable; return ERROR_SUCCESS; }
int BthWriteAuthenticationEnable(uint8_t ae) { auth_enable = ae; return ERROR_SUCCESS; }
int BthReadPageTimeout(int16_t *t) { *t = page_timeout; return ERROR_SUCCESS; }
int BthActivatePAN(int on) { return ERROR_SUCCESS; }
int BthSetSecurityUI(intptr_t ev, int store, int proc) { return ERROR_SUCCESS; }
int BthGetPINRequest(BT_ADDR *a) { return ERROR_NOT_FOUND; }   /* no peer asks for a PIN by itself */

int BthPerformInquiry(int lap, uint8_t length, uint8_t max, int cbuf, int *found, BTHINQUIRYRESULT *list)
{
    pthread_mutex_lock(&mx);
    load();
    int n = npeers;
    if (max && n > max) n = max;
    if (n > cbuf) n = cbuf;
    for (int i = 0; i < n; i++) {
        memset(&list[i], 0, sizeof list[i]);
        list[i].ba.sap = (int32_t)(uint32_t)peers[i].addr;
        list[i].ba.nap = (int16_t)(peers[i].addr >> 32);
        list[i].cod = peers[i].cod;
    }
    *found = n;
    pthread_mutex_unlock(&mx);
    return ERROR_SUCCESS;
}

/* The name goes out as UTF-16, with its terminating zero counted in *required. */
int BthRemoteNameQuery(BT_ADDR *a, int cbuf, int *required, uint16_t *name)
{
    peer *p = find(a);
    if (!p) return ERROR_NOT_FOUND;
    int n = (int)strlen(p->name);
    *required = n + 1;
    if (cbuf < n + 1) return 122;
    for (int i = 0; i <= n; i++) name[i] = (unsigned char)p->name[i];
    return ERROR_SUCCESS;
}

int BthGetRemoteCOD(BT_ADDR *a, int32_t *cod) { peer *p = find(a); if (!p) return ERROR_NOT_FOUND; *cod = p->cod; return ERROR_SUCCESS; }
int BthReadLinkPolicySettings(BT_ADDR *a, int16_t *lps) { peer *p = find(a); if (!p) return ERROR_NOT_FOUND; *lps = p->policy; return ERROR_SUCCESS; }
int BthWriteLinkPolicySettings(BT_ADDR *a, int16_t lps) { peer *p = find(a); if (!p) return ERROR_NOT_FOUND; p->policy = lps; return ERROR_SUCCESS; }
int BthGetRole(BT_ADDR *a, int16_t *role) { peer *p = find(a); if (!p || !p->conn) return ERROR_NOT_FOUND; *role = p->role; return ERROR_SUCCESS; }
int BthSwitchRole(BT_ADDR *a, int16_t role) { peer *p = find(a); if (!p || !p->conn) return ERROR_NOT_FOUND; p->role = role; return ERROR_SUCCESS; }
int BthReadRSSI(BT_ADDR *a, int8_t *rssi) { peer *p = find(a); if (!p || !p->conn) return ERROR_NOT_FOUND; *rssi = -40; return ERROR_SUCCESS; }

int BthPairRequest(BT_ADDR *a, int len, const uint8_t *pin) { peer *p = find(a); if (!p) return ERROR_NOT_FOUND; p->paired = 1; return ERROR_SUCCESS; }
int BthSetPIN(BT_ADDR *a, int len, const uint8_t *pin) { return find(a) ? ERROR_SUCCESS : ERROR_NOT_FOUND; }
int BthRefusePINRequest(BT_ADDR *a) { return ERROR_SUCCESS; }
int BthRevokePIN(BT_ADDR *a) { return ERROR_SUCCESS; }
int BthRevokeLinkKey(BT_ADDR *a) { peer *p = find(a); if (p) p->paired = 0; return ERROR_SUCCESS; }

static int connect(BT_ADDR *a, int16_t *handle)
{
    static uint16_t next = 0x40;
    pthread_mutex_lock(&mx);
    peer *p = find(a);
    if (p && !p->conn) p->conn = next++;
    if (p) *handle = (int16_t)p->conn;
    pthread_mutex_unlock(&mx);
    return p ? ERROR_SUCCESS : ERROR_NOT_FOUND;
}
int BthCloseConnection(uint16_t h) { peer *p = by_handle(h); if (!p) return ERROR_NOT_FOUND; p->conn = 0; return ERROR_SUCCESS; }
int BthTerminateIdleConnections(void) { load(); for (int i = 0; i < npeers; i++) peers[i].conn = 0; return ERROR_SUCCESS; }

int BthGetBasebandConnections(int max, BASEBAND_CONNECTION *c, int *n)
{
    load();
    *n = 0;
    for (int i = 0; i < npeers && *n < max; i++)
        if (peers[i].conn) {
            memset(&c[*n], 0, sizeof c[*n]);
            c[*n].hConnection = peers[i].conn;
            c[*n].baAddress = (BT_ADDR){ (int32_t)(uint32_t)peers[i].addr, (int16_t)(peers[i].addr >> 32), 0 };
            c[*n].flags = 1;   /* ACL link */
            (*n)++;
        }
    return ERROR_SUCCESS;
}

/* The HID driver's connect and disconnect (coredll's DeviceIoControl on BHI0:) and ProntoHelpers' PAN
 * connect and disconnect make and end the peer's baseband link. */
int BthStubLink(BT_ADDR *a, int up)
{
    int16_t h;
    peer *p = find(a);
    if (!p) return ERROR_NOT_FOUND;
    if (up) return connect(a, &h);
    p->conn = 0;
    return ERROR_SUCCESS;
}
