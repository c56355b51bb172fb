/* Stand-in, not the real thing: Windows' hid.dll, setupapi.dll and kernel32.dll, as far as mHID
 * calls them, and the laser-diode driver boards behind them. Mono loads it in their place
 * (tmHIDLD.dll.config). The boards are the lines of the file that TMHID_BOARDS names, read again
 * at each enumeration: a device path, then key=value words (README.md). A path is one board for
 * the life of the process; every reply is computed from its line and from what it kept. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <stdint.h>

typedef struct {
    char path[256];
    int other, card, fw, osc, mcp, osccheck, pd, ld, bd, tec, vr, alarm, over, amf;
    float ocbt;
    unsigned char eep[256], eep30[256], setup[13], rep[2][4], reply[65];
    int ldon, tecon, longshort, pg, pw, code[4], mode, lock, imhere, ignore;
} Board;

typedef struct { uint32_t cbSize; unsigned char guid[16]; uint32_t flags; uintptr_t reserved; } IfData;

#define MAXBOARDS 64
#define HANDLE_BASE 0x7E000000L   /* no file descriptor of Mono's: its closing them fails harmlessly */
static Board boards[MAXBOARDS];
static int nboards;
static int present[MAXBOARDS], npresent;

/* The start-up settings of EEPROM bytes 0 and 4, and the codes stored at 13 to 20. */
static void power_on(Board *b)
{
    b->ldon = (b->eep[0] & 8) != 0;
    b->tecon = (b->eep[0] & 0x10) != 0;
    b->longshort = (b->eep[0] & 0x20) != 0;
    b->pg = b->eep[4] & 3;
    for (int k = 0; k < 4; k++)    /* bias, LD, temperature, DC */
        b->code[k] = ((b->eep[13 + 2 * k] & 0x0F) << 8) | b->eep[14 + 2 * k];
}

static Board *board_of(const char *path)
{
    for (int i = 0; i < nboards; i++)
        if (strcmp(boards[i].path, path) == 0) return &boards[i];
    if (nboards == MAXBOARDS) return NULL;
    Board *b = &boards[nboards++];
    snprintf(b->path, sizeof b->path, "%s", path);
    memset(b->eep, 0xFF, 256);
    memset(b->eep30, 0xFF, 256);
    memset(b->rep, 0xFF, sizeof b->rep);
    b->lock = 2;
    power_on(b);
    return b;
}

static void read_boards(void)
{
    npresent = 0;
    const char *name = getenv("TMHID_BOARDS");
    FILE *f = name ? fopen(name, "r") : NULL;
    if (!f) return;
    char line[1024];
    while (fgets(line, sizeof line, f) && npresent < MAXBOARDS) {
        char *w = strtok(line, " \t\r\n");
        if (!w || *w == '#') continue;
        Board *b = board_of(w);
        if (!b) break;
        present[npresent++] = (int)(b - boards);
        b->other = b->card = b->fw = b->osc = b->mcp = b->osccheck = b->pd = b->ld = b->bd = 0;
        b->tec = b->vr = b->alarm = b->over = b->amf = 0;
        b->ocbt = 0;
        while ((w = strtok(NULL, " \t\r\n"))) {
            char *v = strchr(w, '=');
            if (!v) { b->other = strcmp(w, "other") == 0 || b->other; continue; }
            *v++ = 0;
            long n = strtol(v, NULL, 0);
            if (!strcmp(w, "card")) b->card = n;
            else if (!strcmp(w, "fw")) b->fw = n;
            else if (!strcmp(w, "osc")) b->osc = n;
            else if (!strcmp(w, "mcp")) b->mcp = n;
            else if (!strcmp(w, "osccheck")) b->osccheck = n;
            else if (!strcmp(w, "pd")) b->pd = n;
            else if (!strcmp(w, "ld")) b->ld = n;
            else if (!strcmp(w, "bd")) b->bd = n;
            else if (!strcmp(w, "tec")) b->tec = n;
            else if (!strcmp(w, "vr")) b->vr = n;
            else if (!strcmp(w, "alarm")) b->alarm = n;
            else if (!strcmp(w, "over")) b->over = n;
            else if (!strcmp(w, "amf")) b->amf = n;
            else if (!strcmp(w, "ocbt")) b->ocbt = strtof(v, NULL);
        }
    }
    fclose(f);
}

static void put16(unsigned char *r, int v) { r[0] = (v >> 8) & 0xFF; r[1] = v & 0xFF; }

/* One output report in (in[0] is the report ID, in[1] the command), the reply in r. */
static void exchange(Board *b, const unsigned char *in, unsigned char *r)
{
    int a = in[2], cnt = in[3] > 61 ? 61 : in[3];
    unsigned char *eep = in[1] >= 0x30 ? b->eep30 : b->eep;
    memset(r, 0, 64);
    if (b->other) return;
    switch (in[1]) {
    case 0x01:
        if (a == 2) { r[0] = b->osccheck; r[1] = -b->osccheck; r[2] = b->osc; r[3] = b->mcp; }
        else put16(r, b->fw);
        break;
    case 0x02: r[0] = b->card; break;
    case 0x03: case 0x30:
        for (int i = 0; i < cnt; i++) r[i] = eep[(a + i) & 0xFF];
        break;
    case 0x04: case 0x31:
        for (int i = 0; i < cnt; i++) eep[(a + i) & 0xFF] = in[4 + i];
        break;
    case 0x06: b->ldon = a != 0; r[0] = b->ldon; break;
    case 0x07: b->tecon = a != 0; r[0] = b->tecon; break;
    case 0x08:
        if (a == 2) { put16(r, b->tec); break; }
        b->pw = ((in[3] << 8) | in[4]) & 0x3FF;
        /* fall through: answered as command 0x22 reads */
    case 0x22:
        if (in[1] == 0x22 && a != 2) b->longshort = a != 0;
        r[0] = b->longshort; r[1] = b->pw & 0xFF; r[2] = b->pw >> 8;
        break;
    case 0x09:
        put16(r, b->pd);
        r[2] = (b->alarm & 0x0F) << 4;
        put16(r + 3, b->ld);
        r[7] = b->tec & 0xFF; r[16] = (b->tec >> 8) & 0xFF;
        put16(r + 8, b->code[0]);
        put16(r + 10, b->code[1]);
        put16(r + 12, b->code[3]);
        r[14] = b->pw & 0xFF;
        r[15] = (b->pw >> 8) | (b->ldon ? 4 : 0) | (b->tecon ? 8 : 0);
        put16(r + 17, b->vr);
        memcpy(r + 21, &b->ocbt, 4);
        r[25] = b->over && !b->ignore ? 0 : 1;
        r[26] = b->amf;
        break;
    case 0x0A:
        if (a != 0x80) b->code[2] = ((a & 0x0F) << 8) | in[3];
        put16(r, b->code[2]);
        break;
    case 0x0B: put16(r, b->ld); break;
    case 0x0C: put16(r, b->bd); break;
    case 0x0D: power_on(b); break;
    case 0x0E:
        if (a != 0x80) b->pg = a;
        r[0] = b->pg;
        break;
    case 0x0F: case 0x10:
        if (a != 0x80) memcpy(b->rep[in[1] - 0x0F], in + 2, 4);
        memcpy(r, b->rep[in[1] - 0x0F], 4);
        break;
    case 0x11:
        if (a == 1 || a == 2) b->lock = a;
        if (a == 3) memcpy(b->setup, in + 3, 13);
        if (a == 4) memcpy(r, b->setup, 13);
        else r[0] = b->lock;
        break;
    case 0x12: b->imhere = a; r[0] = a; break;
    case 0x13: case 0x14: case 0x15: {
        int k = in[1] == 0x15 ? 3 : in[1] - 0x13;
        if (!(a & 0x40)) b->code[k] = ((a & 0x0F) << 8) | in[3];
        put16(r, b->code[k]);
        break;
    }
    case 0x19: {
        static const int bit[4] = {0x01, 0x02, 0x04, 0x40};
        for (int k = 0; k < 4; k++) {
            if (a & (1 << (2 * k))) b->mode |= bit[k];
            if (a & (2 << (2 * k))) b->mode &= ~bit[k];
        }
        r[0] = b->mode;
        break;
    }
    case 0x20: put16(r, b->vr); break;
    case 0x23: b->ignore = 1; break;
    }
}

void HidD_GetHidGuid(unsigned char *guid)
{
    static const unsigned char hid[16] = {0xB2, 0x55, 0x1E, 0x4D, 0x6F, 0xF1, 0xCF, 0x11,
                                          0x88, 0xCB, 0x00, 0x11, 0x11, 0x00, 0x00, 0x30};
    memcpy(guid, hid, 16);
}

void *SetupDiGetClassDevs(const void *guid, void *enumerator, void *hwnd, int flags)
{
    read_boards();
    return present;
}

int SetupDiEnumDeviceInterfaces(void *set, void *info, const unsigned char *guid, int index, IfData *data)
{
    if (index < 0 || index >= npresent) return 0;
    memcpy(data->guid, guid, 16);
    data->reserved = present[index] + 1;
    return 1;
}

int SetupDiGetDeviceInterfaceDetail(void *set, IfData *data, unsigned char *detail, int size, int *required, void *info)
{
    const char *path = boards[data->reserved - 1].path;
    int need = 4 + (int)strlen(path) + 1;
    if (required) *required = need;
    if (!detail || size < need) return 0;
    strcpy((char *)detail + 4, path);
    return 1;
}

int SetupDiDestroyDeviceInfoList(void *set) { return 1; }

intptr_t CreateFile(const char *name, uint32_t access, int share, void *sa, int disposition, int flags, void *tmpl)
{
    for (int i = 0; i < nboards; i++)
        if (strcmp(boards[i].path, name) == 0) return HANDLE_BASE + i;
    return -1;
}

static Board *board_at(intptr_t h)
{
    return h >= HANDLE_BASE && h < HANDLE_BASE + nboards ? &boards[h - HANDLE_BASE] : NULL;
}

int WriteFile(intptr_t h, const unsigned char *buf, uint32_t n, uint32_t *written, void *ov)
{
    Board *b = board_at(h);
    if (!b || n < 65) return 0;
    b->reply[0] = 0;
    exchange(b, buf, b->reply + 1);
    if (written) *written = n;
    return 1;
}

int ReadFile(intptr_t h, unsigned char *buf, uint32_t n, uint32_t *done, void *ov)
{
    Board *b = board_at(h);
    if (!b) return 0;
    if (n > 65) n = 65;
    memcpy(buf, b->reply, n);
    if (done) *done = n;
    return 1;
}
