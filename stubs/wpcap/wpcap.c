/*
 * Stand-in for WinPcap (wpcap.dll), built as libwpcap.so for Mono on machines without it.
 * It is no packet driver: it lists one adapter, and every frame sent to it is handled by a
 * simulated EtherCAT slave (register memory, configured station address, one write and one
 * read mailbox, a CoE SDO server over objects held in memory) and handed back as the frame
 * that came round the bus. Only the pcap_* calls that EthercatCom makes are exported.
 */
#include <stdint.h>
#include <stdlib.h>
#include <string.h>

struct pcap_if { struct pcap_if *next; char *name; char *description; void *addresses; unsigned int flags; };
struct pcap_pkthdr { int tv_sec; int tv_usec; unsigned int caplen; unsigned int len; };
typedef struct pcap { unsigned char rx[4][1518]; int rxlen[4]; int head, count; struct pcap_pkthdr hdr; } pcap_t;

#define ADAPTER_NAME "\\Device\\NPF_EtherCAT_StandIn"
#define MBX_OUT 0x1400   /* master writes requests here (SM0) */
#define MBX_IN 0x1480    /* master reads replies here (SM1) */
#define MBX_LEN 16
#define SM0STAT 0x805
#define SM1STAT 0x80D

#define DEVICE_NAME "EtherCAT stand-in slave, read in seven-byte segments"

static uint8_t esc[0x2000];

struct object { uint16_t index; uint8_t sub; uint16_t len; uint8_t data[256]; };
static struct object objects[16] = {
    { 0x1000, 0, 4, { 0x92, 0x01, 0x02, 0x00 } },
    { 0x1008, 0, sizeof DEVICE_NAME - 1, DEVICE_NAME },
    { 0x6040, 0, 2, { 0 } },
    { 0x607A, 0, 4, { 0 } },
    { 0x2000, 1, 1, { 5 } },
};

/* SDO server state: the object being uploaded or downloaded, position and toggle bit */
static struct object *seg_obj;
static int seg_upload, seg_pos, seg_size, seg_toggle;
static uint8_t seg_buf[256];

static struct object *find_object(uint16_t index, uint8_t sub)
{
    for (int i = 0; i < 16; i++)
        if (objects[i].len && objects[i].index == index && objects[i].sub == sub)
            return &objects[i];
    return NULL;
}

static void put32(uint8_t *p, uint32_t v) { p[0] = v; p[1] = v >> 8; p[2] = v >> 16; p[3] = v >> 24; }

static void sdo_abort(const uint8_t *req, uint8_t *rep, uint32_t code)
{
    rep[0] = 0x80; rep[1] = req[1]; rep[2] = req[2]; rep[3] = req[3];
    put32(rep + 4, code);
    seg_obj = NULL;
}

/* One CANopen SDO request (8 bytes) in, one reply out */
static void sdo_server(const uint8_t *req, uint8_t *rep)
{
    uint8_t cmd = req[0];
    memset(rep, 0, 8);
    if ((cmd & 0xE0) == 0x40) {                       /* initiate upload */
        struct object *o = find_object(req[1] | req[2] << 8, req[3]);
        if (!o) { sdo_abort(req, rep, 0x06020000); return; }
        memcpy(rep + 1, req + 1, 3);
        if (o->len <= 4) {
            rep[0] = 0x43 | ((4 - o->len) << 2);
            memcpy(rep + 4, o->data, o->len);
        } else {
            rep[0] = 0x41;
            put32(rep + 4, o->len);
            seg_obj = o; seg_upload = 1; seg_pos = 0; seg_toggle = 0;
        }
    } else if ((cmd & 0xE0) == 0x60) {                /* upload segment */
        if (!seg_obj || !seg_upload) { sdo_abort(req, rep, 0x05040001); return; }
        if ((cmd & 0x10) != seg_toggle) { sdo_abort(req, rep, 0x05030000); return; }
        int n = seg_obj->len - seg_pos > 7 ? 7 : seg_obj->len - seg_pos;
        int last = seg_pos + n == seg_obj->len;
        rep[0] = seg_toggle | ((7 - n) << 1) | last;
        memcpy(rep + 1, seg_obj->data + seg_pos, n);
        seg_pos += n; seg_toggle ^= 0x10;
        if (last) seg_obj = NULL;
    } else if ((cmd & 0xE0) == 0x20) {                /* initiate download */
        struct object *o = find_object(req[1] | req[2] << 8, req[3]);
        if (!o) { sdo_abort(req, rep, 0x06020000); return; }
        if (cmd & 0x02) {                             /* expedited */
            o->len = (cmd & 0x01) ? 4 - ((cmd >> 2) & 3) : 4;
            memcpy(o->data, req + 4, o->len);
        } else {
            seg_size = req[4] | req[5] << 8 | req[6] << 16 | req[7] << 24;
            if (seg_size > 256) { sdo_abort(req, rep, 0x06070012); return; }
            seg_obj = o; seg_upload = 0; seg_pos = 0; seg_toggle = 0;
        }
        rep[0] = 0x60; memcpy(rep + 1, req + 1, 3);
    } else if ((cmd & 0xE0) == 0x00) {                /* download segment */
        if (!seg_obj || seg_upload) { sdo_abort(req, rep, 0x05040001); return; }
        if ((cmd & 0x10) != seg_toggle) { sdo_abort(req, rep, 0x05030000); return; }
        int n = 7 - ((cmd >> 1) & 7);
        if (seg_pos + n > seg_size) { sdo_abort(req, rep, 0x06070012); return; }
        memcpy(seg_buf + seg_pos, req + 1, n);
        seg_pos += n;
        rep[0] = 0x20 | seg_toggle; seg_toggle ^= 0x10;
        if (cmd & 0x01) {
            seg_obj->len = seg_pos;
            memcpy(seg_obj->data, seg_buf, seg_pos);
            seg_obj = NULL;
        }
    } else if (cmd == 0x80) {
        seg_obj = NULL;
        memset(rep, 0, 8);
    } else {
        sdo_abort(req, rep, 0x05040001);
    }
}

/* A request written to the write mailbox: answer it in the read mailbox */
static void mailbox_written(void)
{
    uint8_t *in = esc + MBX_OUT, *out = esc + MBX_IN;
    uint8_t counter = in[5] & 0xF0;
    memset(out, 0, MBX_LEN);
    if ((in[5] & 0x0F) == 3 && (in[7] >> 4) == 2) {   /* CoE, SDO request */
        out[0] = 10; out[5] = 0x03 | counter; out[7] = 0x30;
        sdo_server(in + 8, out + 8);
    } else {                                          /* mailbox error: unsupported protocol */
        out[0] = 4; out[5] = 0x00 | counter;
        out[6] = 1; out[8] = 2;
    }
    esc[SM1STAT] |= 0x08;
}

static void process_frame(uint8_t *f, int size)
{
    int pos = 16;
    uint16_t station = esc[0x10] | esc[0x11] << 8;
    if (size < 28 || f[12] != 0x88 || f[13] != 0xA4)
        return;
    for (;;) {
        uint8_t cmd = f[pos];
        uint16_t adp = f[pos + 2] | f[pos + 3] << 8, ado = f[pos + 4] | f[pos + 5] << 8;
        uint16_t dl = f[pos + 6] | f[pos + 7] << 8, len = dl & 0x7FF;
        uint8_t *data = f + pos + 10, *wkc = data + len;
        int addressed = 0;
        if (pos + 12 + len > size || ado + len > (int)sizeof esc)
            return;
        if (cmd == 1 || cmd == 2) { addressed = adp == 0; adp++; }
        else if (cmd == 4 || cmd == 5) addressed = adp == station;
        else if (cmd == 7 || cmd == 8) { addressed = 1; adp++; }
        f[pos + 2] = adp; f[pos + 3] = adp >> 8;
        if (addressed) {
            if (cmd == 1 || cmd == 4 || cmd == 7) {
                memcpy(data, esc + ado, len);
                if (ado <= MBX_IN + MBX_LEN - 1 && ado + len >= MBX_IN + MBX_LEN)
                    esc[SM1STAT] &= ~0x08;
            } else {
                memcpy(esc + ado, data, len);
                if (ado <= MBX_OUT && ado + len >= MBX_OUT + MBX_LEN)
                    mailbox_written();
            }
            uint16_t w = (wkc[0] | wkc[1] << 8) + 1;
            wkc[0] = w; wkc[1] = w >> 8;
        }
        if (!(dl & 0x8000))
            break;
        pos += 12 + len;
    }
    f[6] |= 0x02;   /* the frame went through a slave */
}

int pcap_findalldevs_ex(const char *source, void *auth, struct pcap_if **alldevs, char *errbuf)
{
    struct pcap_if *d = calloc(1, sizeof *d);
    (void)source; (void)auth; (void)errbuf;
    d->name = strdup(ADAPTER_NAME);
    d->description = strdup("EtherCAT stand-in adapter (simulated slave)");
    *alldevs = d;
    return 0;
}

void pcap_freealldevs(struct pcap_if *alldevs)
{
    while (alldevs) {
        struct pcap_if *next = alldevs->next;
        free(alldevs->name); free(alldevs->description); free(alldevs);
        alldevs = next;
    }
}

pcap_t *pcap_open(const char *source, int snaplen, int flags, int timeout, void *auth, char *errbuf)
{
    (void)snaplen; (void)flags; (void)timeout; (void)auth;
    if (!source || strcmp(source, ADAPTER_NAME) != 0) {
        if (errbuf) strcpy(errbuf, "no such adapter");
        return NULL;
    }
    return calloc(1, sizeof(pcap_t));
}

void pcap_close(pcap_t *p) { free(p); }

int pcap_sendpacket(pcap_t *p, const unsigned char *buf, int size)
{
    if (size > 1518 || p->count == 4)
        return -1;
    int slot = (p->head + p->count) % 4;
    memcpy(p->rx[slot], buf, size);
    p->rxlen[slot] = size;
    process_frame(p->rx[slot], size);
    p->count++;
    return 0;
}

int pcap_next_ex(pcap_t *p, struct pcap_pkthdr **header, const unsigned char **data)
{
    if (p->count == 0)
        return 0;
    p->hdr.caplen = p->hdr.len = p->rxlen[p->head];
    *header = &p->hdr;
    *data = p->rx[p->head];
    p->head = (p->head + 1) % 4;
    p->count--;
    return 1;
}
