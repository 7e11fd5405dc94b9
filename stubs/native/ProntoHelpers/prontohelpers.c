/* Stand-in for the notetaker's ProntoHelpers.dll, the driver helpers that 017_ProntoLib calls. The
 * chips keep what is written to them: the PIC's registers and buffer (the built-in braille display
 * is PIC buffer 1.., or BRHSetDots on the 18-cell model), the clock, the EEPROM, the audio codec's
 * registers and the FM radio's registers. The PIC reports a Pronto 40 (register 255 = 0x50): a
 * braille display of 40 cells, both keyboards and the FM radio. The radio receives the stations
 * listed in radio.stations beside this library ($PRONTO_RADIO_STATIONS overrides), one per line:
 * "<MHz> <field strength 0-7> <stereo 0|1>". What reaches the display's cells is printed as a line
 * "braille: " with one Unicode braille pattern per cell. The licence check always refuses. Hooks, input
 * clients, registry flushes, database saves and the Bluetooth helpers answer plain success values. */
#define _GNU_SOURCE
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>
#include "sibling.h"

static pthread_mutex_t mx = PTHREAD_MUTEX_INITIALIZER;

/* ---- PIC ---- */
static uint8_t pic[256] = { [255] = 0x50 };
static uint8_t picbuf[4096];

int I2CHInit(void) { return 1; }
int I2CHReadPIC(uint8_t reg, uint8_t *data) { *data = pic[reg]; return 1; }
int I2CHWritePIC(uint8_t reg, uint8_t data) { if (reg != 255) pic[reg] = data; return 1; }

/* prints the cells of the display as Unicode braille patterns (U+2800 + dots, bit 0 = dot 1) */
static void show_cells(const uint8_t *dots, int count)
{
    printf("braille: ");
    for (int i = 0; i < count; i++)
        printf("%c%c%c", 0xE2, 0xA0 | dots[i] >> 6, 0x80 | (dots[i] & 0x3F));
    printf("\n");
    fflush(stdout);
}

int I2CHReadPICBuffer(int16_t addr, int16_t count, uint8_t *data)
{
    if (addr < 0 || count < 0 || addr + count > (int)sizeof picbuf) return 0;
    memcpy(data, picbuf + addr, count);
    return 1;
}

int I2CHWritePICBuffer(int16_t addr, int16_t count, const uint8_t *data)
{
    if (addr < 0 || count < 0 || addr + count > (int)sizeof picbuf) return 0;
    memcpy(picbuf + addr, data, count);
    if (addr == 1) show_cells(data, count);
    return 1;
}

/* ---- clock: registers 2..6 are seconds, minutes, hours, date and month in BCD; they run on
 * from what was last written ---- */
static uint8_t rtc[64];
static time_t rtc_offset;

static uint8_t bcd(int v) { return (uint8_t)((v / 10) << 4 | v % 10); }
static int bin(uint8_t v) { return (v >> 4) * 10 + (v & 15); }

static void rtc_now(void)
{
    time_t t = time(NULL) + rtc_offset;
    struct tm tm;
    localtime_r(&t, &tm);
    rtc[2] = bcd(tm.tm_sec); rtc[3] = bcd(tm.tm_min); rtc[4] = bcd(tm.tm_hour);
    rtc[5] = bcd(tm.tm_mday); rtc[6] = bcd(tm.tm_mon + 1);
}

int I2CHReadRTC(uint8_t reg, uint8_t *data, uint8_t count)
{
    if (reg + count > (int)sizeof rtc) return 0;
    pthread_mutex_lock(&mx);
    rtc_now();
    memcpy(data, rtc + reg, count);
    pthread_mutex_unlock(&mx);
    return 1;
}

int I2CHWriteRTC(uint8_t reg, const uint8_t *data, uint8_t count)
{
    if (reg + count > (int)sizeof rtc) return 0;
    pthread_mutex_lock(&mx);
    rtc_now();
    memcpy(rtc + reg, data, count);
    if (reg < 7 && reg + count > 2) {
        time_t t = time(NULL);
        struct tm tm;
        localtime_r(&t, &tm);
        tm.tm_sec = bin(rtc[2]); tm.tm_min = bin(rtc[3]); tm.tm_hour = bin(rtc[4]);
        tm.tm_mday = bin(rtc[5]); tm.tm_mon = bin(rtc[6]) - 1; tm.tm_isdst = -1;
        rtc_offset = mktime(&tm) - t;
    }
    pthread_mutex_unlock(&mx);
    return 1;
}

/* ---- EEPROM ---- */
static uint8_t eep[0x2000];
int I2CHReadEEP(int16_t addr, uint8_t *data, int *err) { *data = eep[addr & 0x1FFF]; *err = 0; return 1; }
int I2CHWriteEEP(int16_t addr, uint8_t data, int *err) { eep[addr & 0x1FFF] = data; *err = 0; return 1; }

/* ---- FM radio: 30/31 set the tune position (10 bits, 0.05 MHz steps from 64 MHz); 31 bit 7
 * seeks, bit 6 upwards, to 30/31 as the band limit and then on from the other end of the band
 * (87.5-108 MHz) back to where it began. 16/17 report the position, 17 bit 3 tuned;
 * 2 reports stereo (bit 4) and field strength (bits 1-3). ---- */
static uint8_t radio[32];
static int radio_volume, radio_zcd;
typedef struct { int pos, strength, stereo; } station;

static int stations(station *s, int max)
{
    FILE *f = sibling_file("PRONTO_RADIO_STATIONS", "radio.stations");
    char line[256];
    int n = 0;
    double mhz;
    while (f && n < max && fgets(line, sizeof line, f))
        if (line[0] != '#' && sscanf(line, "%lf %d %d", &mhz, &s[n].strength, &s[n].stereo) == 3)
            s[n++].pos = (int)((mhz * 100 - 6400) / 5 + 0.5);
    if (f) fclose(f);
    return n;
}

/* steps from the start to p in the seek's direction, going round the band (470-880) once */
static int seek_distance(int p, int cur, int limit, int up)
{
    int d = up ? p - cur : cur - p, far = up ? limit - cur : cur - limit;
    return d > 0 && d <= far ? d : d + 880 - 470 + 1;
}

static void tune(int pos, int seek, int up)
{
    station s[64];
    int n = stations(s, 64), cur = radio[16] | (radio[17] & 3) << 8, found = -1;
    for (int i = 0; i < n; i++) {
        if (!seek) { if (s[i].pos == pos) found = i; continue; }
        int d = seek_distance(s[i].pos, cur, pos, up);
        if (found < 0 || d < seek_distance(s[found].pos, cur, pos, up)) found = i;
    }
    if (seek && found >= 0) pos = s[found].pos;
    if (seek && found < 0) pos = cur;
    radio[16] = pos & 255;
    radio[17] = (uint8_t)((pos >> 8) & 3) | (found >= 0 ? 8 : 0);
    radio[2] = found >= 0 ? (uint8_t)((s[found].stereo ? 0x10 : 0) | (s[found].strength & 7) << 1) : 0;
}

int I2CHReadRadio(uint8_t reg, uint8_t *data) { *data = reg < 32 ? radio[reg] : 0; return reg < 32; }

int I2CHWriteRadio(uint8_t reg, uint8_t data)
{
    if (reg >= 32) return 0;
    pthread_mutex_lock(&mx);
    if (reg != 2 && reg != 16 && reg != 17) radio[reg] = data;
    if (reg == 31) tune(radio[30] | (data & 3) << 8, data & 0x80, data & 0x40);
    pthread_mutex_unlock(&mx);
    return 1;
}

int I2CHReadRadioVolume(int *v) { *v = radio_volume; return 1; }
int I2CHWriteRadioVolume(int v) { radio_volume = v; return 1; }
int I2CHSetRadioVolumeZCD(int mode) { radio_zcd = mode; return 1; }

/* ---- built-in display of the 18-cell model ---- */
static uint8_t cells[18];
static int display_on = 1;
void BRHInit(void) { }
void BRHTerminate(void) { }
void BRHSetDots(const uint8_t *dots) { memcpy(cells, dots, sizeof cells); show_cells(cells, sizeof cells); }
void BRHPowerOn(void) { display_on = 1; }
void BRHPowerOff(void) { display_on = 0; }

/* ---- audio codec ---- */
static int codec[256];
int CDHInit(void) { return 1; }
int CDHTerminate(void) { return 1; }
int CDHReadRegister(int reg, int *data) { *data = codec[reg & 255]; return 1; }
int CDHWriteRegister(int reg, int data) { codec[reg & 255] = data; return 1; }
int CDHReadBit(int reg, int bit, int *data) { *data = codec[reg & 255] >> bit & 1; return 1; }
int CDHWriteBit(int reg, int bit, int data)
{
    codec[reg & 255] = data ? codec[reg & 255] | 1 << bit : codec[reg & 255] & ~(1 << bit);
    return 1;
}
int CDHReadBits(int reg, int mask, int *data) { *data = codec[reg & 255] & mask; return 1; }
int CDHWriteBits(int reg, int mask, int data) { codec[reg & 255] = (codec[reg & 255] & ~mask) | (data & mask); return 1; }

/* ---- memory-mapped ports: a port is a block of bits that keeps what is written ---- */
static uint32_t ports[16];
static int nports;
int PortAllocPhysical(int base, int size) { return nports < 16 ? ++nports : 0; }
void PortFree(int h) { }
int PortReadBit(int h, int size, int bit) { return h > 0 && h <= 16 ? ports[h - 1] >> bit & 1 : 0; }
void PortWriteBit(int h, int size, int bit, int state)
{
    if (h > 0 && h <= 16) ports[h - 1] = state ? ports[h - 1] | 1u << bit : ports[h - 1] & ~(1u << bit);
}
uint8_t PortReadByte(int h) { return h > 0 && h <= 16 ? (uint8_t)ports[h - 1] : 0; }

/* ---- USB function ---- */
static char usb_client[500] = "Serial_Class";
void USBHInitialize(void) { }
void USBHTerminate(void) { }
int USBHChangeCurrentClientEx(const char *name, int force)
{
    if (!name || !*name) return 0;
    snprintf(usb_client, sizeof usb_client, "%s", name);
    return 1;
}
int USBHGetCurrentClient(char *name, int max)
{
    if (max > 0) snprintf(name, max, "%s", usb_client);
    return 1;
}

/* ---- network notifications: the queue is an event that nothing sets (no adapter changes) ---- */
int NDHInit(intptr_t *ndis, intptr_t *mq)
{
    intptr_t (*create)(void *, int, int, void *) = sibling("coredll", "CreateEvent");
    *ndis = 0x5A001;
    *mq = create ? create(NULL, 1, 0, NULL) : 0;
    return *mq != 0;
}
void NDHTerminate(intptr_t ndis, intptr_t mq)
{
    int (*close)(intptr_t) = sibling("coredll", "CloseHandle");
    if (close && mq) close(mq);
}
int NDHGetNextNotification(intptr_t mq, int *type, uint16_t *name, int *len) { return 0; }

/* ---- input, hooks, system ---- */
int MHRegisterInputClient(int hwnd) { return 1; }
int MHUnregisterInputClient(int hwnd) { return 1; }
int MHSaveRegistryKey(intptr_t key) { return 0; }
int MHGetFlashID(void) { return 0x00EC0001; }
int HKRegisterClient(int hwnd) { return 1; }
int HKUnregisterClient(int hwnd) { return 1; }
int LHVerifyLicense(const char *product, const char *file) { return 0; }
int DBHSaveDatabase(const char *name, const char *src, const char *dst) { return 1; }
int DBHSaveDatabaseByID(int id, const char *src, const char *dst) { return 1; }

/* ---- Bluetooth helpers ---- */
static uint8_t sdp_record[] = { 0x35, 0x03, 0x09, 0x00, 0x00 };
static int bt_power = 1;
void BTHPower(int on) { bt_power = on != 0; }
int BTHPowerState(void) { return bt_power; }   /* read by the btdrt stand-in */
int BTHDoSdp(int cls, void *addr, uint8_t *channel, void **record, int *len, int *subclass, void *service)
{
    *channel = 1;
    *record = sdp_record;
    *len = sizeof sdp_record;
    *subclass = 0x40;
    return 0;
}
int BTHFreeSdpRecord(void *record) { return 1; }
int BTHRegisterSerialPortService(const char *name, int channel, intptr_t *handle)
{
    static intptr_t next = 0x5B001;
    *handle = next++;
    return 1;
}
int BTHDeregisterService(intptr_t handle) { return 1; }
int BTHRegisterAudioDevice(void *addr) { return 1; }
/* A PAN connect keeps the link to its peer: the stack's baseband link (btdrt) and the network adapter
 * BTPAN1, which the OpenNETCF stand-in lists while BTHPANLinkUp answers 1. */
static int pan_up;
static void pan_link(void *addr, int up)
{
    int (*link)(void *, int) = (int (*)(void *, int))sibling("btdrt", "BthStubLink");
    if (link) link(addr, up);
    pan_up = up;
}
int BTHActivatePANDevice(void *addr, int mode) { pan_link(addr, 1); return 1; }
int BTHDeactivatePANDevice(void *addr) { pan_link(addr, 0); return 1; }
int BTHPANLinkUp(void) { return pan_up; }
int BTHForceConnectPANNetworks(void) { return 1; }
