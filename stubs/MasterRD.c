/*
 * Stand-in for MasterRD.dll, the driver of the RFID/NFC card reader that IBDual drives through
 * mo_declare.vb. It is not the driver: it plays a reader on serial port 1 with the cards of a
 * field held in memory (Mifare Classic 1K, NFC Ultralight and ISO15693), so that IBDual runs
 * where the device is not. Only the functions that IBDual calls are here, with stub_field, which
 * sets the field for the tests, and stub_last_beep and stub_last_light, which give the tests the
 * last signals. Every function returns 0 for success and nonzero for failure.
 */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define MAX_CARDS 8
#define MIFARE 1
#define NFC 2
#define ISO15693 3

typedef struct {
    int type;
    unsigned char uid[8];
    int uidlen;
    unsigned char mem[1024];
} card;

static card field[MAX_CARDS];
static int ncards = -1;          /* -1: field not yet set */
static int port_open = 0;
static int iso15693_mode = 0;    /* 0: ISO14443A, 1: ISO15693 */
static int selected = -1;
static int auth_sector = -1;

/* Drops the selected card and its authenticated sector. */
static void deselect(void)
{
    selected = -1;
    auth_sector = -1;
}

static void blank(card *c)
{
    memset(c->mem, 0, sizeof c->mem);
    if (c->type == MIFARE) {
        for (int s = 0; s < 16; s++) {
            unsigned char *t = c->mem + (s * 4 + 3) * 16;
            memset(t, 0xFF, 6);
            t[6] = 0xFF; t[7] = 0x07; t[8] = 0x80; t[9] = 0x69;
            memset(t + 10, 0xFF, 6);
        }
    }
}

int stub_field(const char *uids)
{
    card nuevo[MAX_CARDS];
    int n = 0;
    const char *p = uids ? uids : "";
    while (*p) {
        const char *fin = strchr(p, ',');
        size_t len = fin ? (size_t)(fin - p) : strlen(p);
        if (n == MAX_CARDS || (len != 8 && len != 14 && len != 16)) return 1;
        card *c = &nuevo[n++];
        c->type = len == 8 ? MIFARE : len == 14 ? NFC : ISO15693;
        c->uidlen = (int)len / 2;
        for (int i = 0; i < c->uidlen; i++) {
            char hex[3] = { p[2 * i], p[2 * i + 1], 0 };
            if (!isxdigit((unsigned char)hex[0]) || !isxdigit((unsigned char)hex[1])) return 1;
            c->uid[i] = (unsigned char)strtol(hex, NULL, 16);
        }
        blank(c);
        if (!fin) break;
        p = fin + 1;
        if (!*p) return 1;
    }
    memcpy(field, nuevo, sizeof(card) * n);
    ncards = n;
    deselect();
    return 0;
}

/* Counts the ISO14443A cards (Mifare and NFC) in the field; last gets the index of the last one. */
static int count_14443a(int *last)
{
    int n = 0;
    for (int i = 0; i < ncards; i++)
        if (field[i].type != ISO15693) { n++; *last = i; }
    return n;
}

static int ready_14443a(void) { return port_open && !iso15693_mode; }
static int ready_15693(void) { return port_open && iso15693_mode; }

int rf_init_com(int port, int baud)
{
    (void)baud;
    if (port != 1) return 1;
    port_open = 1;
    iso15693_mode = 0;
    if (ncards < 0) stub_field("1A2B3C4D,E0040150A1B2C3D4");
    deselect();
    return 0;
}

int rf_ClosePort(void)
{
    if (!port_open) return 1;
    port_open = 0;
    deselect();
    return 0;
}

int rf_init_type(short icdev, unsigned char type)
{
    (void)icdev;
    if (!port_open) return 1;
    if (type == '1') iso15693_mode = 1;
    else if (type == 'A') iso15693_mode = 0;
    else return 1;
    deselect();
    return 0;
}

/* The beeper and the LED show as a line on standard error; the last value of each is kept for the tests. */
static int last_beep = -1, last_light = -1;

static int signal_line(const char *what, int value, int *last)
{
    if (!port_open) return 1;
    *last = value;
    fprintf(stderr, "MasterRD: %s %d\n", what, value);
    fflush(stderr);
    return 0;
}

int rf_beep(short icdev, unsigned char tiempo)
{
    (void)icdev;
    return signal_line("beep", tiempo, &last_beep);
}

int rf_light(short icdev, unsigned char color)
{
    (void)icdev;
    return signal_line("light", color, &last_light);
}

/* For the tests: the last values that rf_beep and rf_light passed on, -1 if none yet. */
int stub_last_beep(void) { return last_beep; }
int stub_last_light(void) { return last_light; }

int rf_request(short icdev, unsigned char model, short *tagtype)
{
    int i = -1;
    (void)icdev; (void)model;
    if (!ready_14443a() || count_14443a(&i) == 0) return 1;
    *tagtype = field[i].type == MIFARE ? 0x0004 : 0x0044;
    deselect();
    return 0;
}

int rf_anticoll(short icdev, unsigned char bcnt, unsigned char *snr, unsigned char *len)
{
    int i = -1;
    (void)icdev; (void)bcnt;
    if (!ready_14443a() || count_14443a(&i) != 1) return 1;
    memcpy(snr, field[i].uid, field[i].uidlen);
    *len = (unsigned char)field[i].uidlen;
    return 0;
}

int rf_select(short icdev, unsigned char *snr, unsigned char srclen, unsigned char *size)
{
    (void)icdev;
    if (!ready_14443a()) return 1;
    for (int i = 0; i < ncards; i++) {
        if (field[i].type == ISO15693 || srclen > field[i].uidlen) continue;
        if (memcmp(field[i].uid, snr, srclen) == 0) {
            deselect();
            selected = i;
            *size = field[i].type == MIFARE ? 0x08 : 0x00;
            return 0;
        }
    }
    return 1;
}

int rf_ul_select(short icdev, unsigned char *snr, unsigned char *len)
{
    (void)icdev;
    if (!ready_14443a()) return 1;
    for (int i = 0; i < ncards; i++) {
        if (field[i].type != NFC) continue;
        deselect();
        selected = i;
        memcpy(snr, field[i].uid, 7);
        *len = 7;
        return 0;
    }
    return 1;
}

int rf_M1_authentication2(short icdev, unsigned char model, unsigned char block, unsigned char *key)
{
    (void)icdev;
    auth_sector = -1;
    if (!ready_14443a() || selected < 0 || field[selected].type != MIFARE || block > 63) return 1;
    unsigned char *trailer = field[selected].mem + ((block / 4) * 4 + 3) * 16;
    if (model == 0x60 && memcmp(trailer, key, 6) == 0) auth_sector = block / 4;
    else if (model == 0x61 && memcmp(trailer + 10, key, 6) == 0) auth_sector = block / 4;
    else return 1;
    return 0;
}

int rf_M1_read(short icdev, unsigned char block, unsigned char *buff, unsigned char *len)
{
    (void)icdev;
    if (!ready_14443a() || selected < 0) return 1;
    card *c = &field[selected];
    if (c->type == MIFARE) {
        if (block > 63 || auth_sector != block / 4) return 1;
        memcpy(buff, c->mem + block * 16, 16);
    } else {
        if (block > 15) return 1;
        for (int k = 0; k < 4; k++) memcpy(buff + 4 * k, c->mem + ((block + k) % 16) * 4, 4);
    }
    *len = 16;
    return 0;
}

int rf_M1_write(short icdev, unsigned char block, unsigned char *buff)
{
    (void)icdev;
    if (!ready_14443a() || selected < 0) return 1;
    card *c = &field[selected];
    if (c->type == MIFARE) {
        if (block > 63 || auth_sector != block / 4) return 1;
        memcpy(c->mem + block * 16, buff, 16);
    } else {
        if (block > 15) return 1;
        memcpy(c->mem + block * 4, buff, 4);
    }
    return 0;
}

static int inventory(unsigned char *buff, unsigned char *len)
{
    int n = 0;
    if (!ready_15693()) return 1;
    for (int i = 0; i < ncards; i++) {
        if (field[i].type != ISO15693) continue;
        buff[9 * n] = 0;
        memcpy(buff + 9 * n + 1, field[i].uid, 8);
        n++;
    }
    if (n == 0) return 1;
    *len = (unsigned char)(9 * n);
    return 0;
}

int ISO15693_Inventory(short icdev, unsigned char *buff, unsigned char *len)
{
    (void)icdev;
    return inventory(buff, len);
}

int ISO15693_Inventorys(short icdev, unsigned char *buff, unsigned char *len)
{
    (void)icdev;
    return inventory(buff, len);
}

static card *find_tag(const unsigned char *uid)
{
    for (int i = 0; i < ncards; i++)
        if (field[i].type == ISO15693 && memcmp(field[i].uid, uid, 8) == 0) return &field[i];
    return NULL;
}

int ISO15693_Read(short icdev, unsigned char model, unsigned char *uid, unsigned char block,
                  unsigned char number, unsigned char *data, unsigned char *len)
{
    (void)icdev; (void)model;
    if (!ready_15693()) return 1;
    card *c = find_tag(uid);
    if (!c || block + number > 28) return 1;
    memcpy(data, c->mem + block * 4, number * 4);
    *len = (unsigned char)(number * 4);
    return 0;
}

int ISO15693_Write(short icdev, unsigned char model, unsigned char *uid, unsigned char block,
                   unsigned char *data)
{
    (void)icdev; (void)model;
    if (!ready_15693()) return 1;
    card *c = find_tag(uid);
    if (!c || block >= 28) return 1;
    memcpy(c->mem + block * 4, data, 4);
    return 0;
}
