/*
 * scomm.c - stand-in for the PCD maker's SComm driver DLLs (ScommDll52.dll,
 * and Sload52.dll for PcdGetOnboardInfo) and for one PCD in RUN that runs the
 * "ModLink" gateway data block, so that the program's PCD gateway mode can be
 * run without Windows and without a PCD. Under Mono, the dllmap entries in
 * App.config send both DLLs to libscomm.so built from this file:
 *
 *     gcc -shared -fPIC -O2 -Wall -o libscomm.so scomm.c ../kernel32/kernel32.c
 *
 * Only the functions SAIA_PG5 calls on the gateway path are provided. All
 * state is in memory and lasts as long as the process. Functions return 0 on
 * success or one of the caller's PCD_* codes. A '\' in a file name is a path
 * separator.
 *
 * Channel setup: PcdRdChanSetupFromIni(Ex) reads the keys Channel, Type,
 * Port, BaudRate, Station, IPAddress, TcpPort, Timeout and Retry of one INI
 * section into the open-data record (missing keys give 0 or ""), and fails
 * with PCD_CANTOPEN when none of them can be read there. INI files are read and
 * written with the kernel32 stand-in's functions, built into this library.
 * PcdWrChanSetupToIni writes the same keys back. Reading the setup also reads
 * _System.sy5 beside the INI file: each line
 *
 *     s.NgbMod.SL<n>.gateway <x> <y> <DB>      (IP<n> for an IP channel)
 *
 * makes DB <DB> a ModLink block of channel n, parsed as modChannels does.
 *
 * A DB has 128 32-bit words; DBs never written read as zeros. ModLink block:
 *   0 marker 1297040451    1 buffer version 1    2 driver version 2008100
 *   3 channel              4 driver type (485 SL, 0 IP)
 *   5 baud index (3)       6 bit settings (821)  7 timeout ms   8 retries
 *   9 mode (1 RTU, 4 TCP/IP)
 *   16 handshake           17..20 timeout, retries, baud, bit settings of a
 *                          port change; 17..25 request header (21 IP,
 *                          22 station, 23 function, 24 address, 25 count)
 *   31 byte count          32.. data; after an error 32 code, 33 argument
 * A write that covers word 16 is stored whole, then the driver answers:
 *   0 -> 100 Free, 1 and 8 -> 101 Ready, 10 -> words 17..20 copied to
 *   7, 8, 5, 6 and 110, 20 -> the Modbus request runs, then 120 or 119.
 *
 * Modbus requests run against one table of 1000 entries each: holding
 * registers 100+i, input registers 200+i, coils 1 at even addresses and
 * discrete inputs 1 at multiples of 3. Data layouts, k = offset in request:
 *   write data   FC5 state in bits 31..24; FC6 value in bits 31..16;
 *                FC15 coil k at word 32+k/32, bit 31-k%32;
 *                FC16 value k at word 32+k/2, bits 31..16 for even k.
 *   read reply   FC3/FC4 register k at word 32+k/2, bits 31..16 for even k,
 *                word 31 = 2 * count; FC1/FC2 coil k at word 32+k/32,
 *                bit k%32, word 31 = (count+7)/8; writes give word 31 = 0.
 * FC23 writes like FC16 and replies like FC3 over the same range. Errors:
 * an unknown function gives code 30 (argument: the function), a count
 * outside the Modbus limits 32 (the count), a range outside the table 33
 * (the first address outside it).
 */

#include <ctype.h>
#include <stddef.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

#define PCD_OK 0
#define PCD_BADPARM 10
#define PCD_CANTOPEN 17
#define PCD_WRERROR 18
#define PCD_NOTOPEN 35

#define PCD_RUN 2       /* PCD_Status */
#define HANDLE 1        /* the one connection handle */

#define DB_WORDS 128
#define MAX_DBS 32
#define TABLE 1000

/* Handshake word and its values (PCD_HSClient, PCD_HSDriver). */
#define W_HS 16
enum { HS_ENDED = 0, HS_REQUESTLINK = 1, HS_KEEPALIVE = 8, HS_CHANGEPORT = 10,
       HS_MODSNDREQ = 20 };
enum { HS_FREE = 100, HS_READY = 101, HS_ENDCHANGEPORT = 110,
       HS_ENDWITHERROR = 119, HS_MODFNCEXECUTED = 120 };

/* Driver_ErrorCodes. */
enum { ERR_FUNCTION = 30, ERR_NB_OF_DATA = 32, ERR_ADDRESS = 33 };

/* Native layouts of tagREQSTATION, tagPCDOPENDATA and PCD_ONBOARDINFO. */
struct reqstation {
    unsigned short SbusStation, FdlStation, TcpPort;
    unsigned int IpAddress;
};

struct pcdopendata {
    short Port, Device;
    int bPguMode;
    unsigned int SbusMode, Protocol, BaudRate, TsDelay, TnDelay;
    unsigned int Timeout, BreakLen, UartFifoLen;
    int bDontClose, bPortOpen, bConnected;
    unsigned int dwType;
    char Channel[64], Section[64];
    unsigned int ModeToTry, Cpu;
    int bAutoStn;
    unsigned int Retry;
    char DeviceName[64];
    int bUseModem, bAutoAnswer;
    char PhoneNumber[64];
    unsigned int CountryCode, AreaCode;
    char Location[64];
    int bUseDialing;
    unsigned int DialRetry;
    int bBues;
    void *hPWDlgParentWnd;
    struct reqstation ReqStation;
    short SrcSap, DstSap, BDstSap;
    char Reserved[70];
};

struct onboardinfo {
    unsigned char SerialNumber[8], MACAddress[8];
    char szFWVersion[16], szSystemName[32], szFabDate[16];
    unsigned char spare[144];
};

_Static_assert(sizeof(void *) != 8 || sizeof(struct pcdopendata) == 520,
               "tagPCDOPENDATA is 520 bytes in a 64-bit process");
_Static_assert(sizeof(struct onboardinfo) == 224, "PCD_ONBOARDINFO is 224 bytes");

/* The setup keys and the open-data fields they fill. */
enum { K_STR, K_U32, K_S16, K_U16 };
static const struct setup_key {
    const char *name;
    int kind;
    size_t off;
} setup_keys[] = {
    { "Channel", K_STR, offsetof(struct pcdopendata, Channel) },
    { "Type", K_U32, offsetof(struct pcdopendata, dwType) },
    { "Port", K_S16, offsetof(struct pcdopendata, Port) },
    { "BaudRate", K_U32, offsetof(struct pcdopendata, BaudRate) },
    { "Station", K_U16, offsetof(struct pcdopendata, ReqStation.SbusStation) },
    { "IPAddress", K_STR, offsetof(struct pcdopendata, DeviceName) },
    { "TcpPort", K_U16, offsetof(struct pcdopendata, ReqStation.TcpPort) },
    { "Timeout", K_U32, offsetof(struct pcdopendata, Timeout) },
    { "Retry", K_U32, offsetof(struct pcdopendata, Retry) },
};
#define N_KEYS (sizeof setup_keys / sizeof setup_keys[0])

static struct db {
    int used, number, modlink;
    unsigned int w[DB_WORDS];
} dbs[MAX_DBS];

static int setup_read, connected, table_ready;
static unsigned short holding[TABLE], inregs[TABLE];
static unsigned char coils[TABLE], inputs[TABLE];

/* ---- files ---- */

/* The INI functions and the path helper of the kernel32 stand-in
   (stubs/kernel32), built into this library too. */
char *unix_path(const char *path);
int GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                             char *buffer, int size, const char *file);
int WritePrivateProfileStringA(const char *section, const char *key, const char *value,
                               const char *file);

/* Optional sign and decimal digits filling all of [s, e). */
static int int_of(const char *s, const char *e, long *value)
{
    char buf[24], *end;

    if (e <= s || e - s >= (long)sizeof buf)
        return 0;
    memcpy(buf, s, e - s);
    buf[e - s] = 0;
    if (!isdigit((unsigned char)buf[buf[0] == '-' || buf[0] == '+']))
        return 0;
    *value = strtol(buf, &end, 10);
    return *end == 0;
}

/* ---- data blocks ---- */

static struct db *find_db(int number, int create)
{
    struct db *d, *free_slot = NULL;

    for (d = dbs; d < dbs + MAX_DBS; d++) {
        if (d->used && d->number == number)
            return d;
        if (!d->used && !free_slot)
            free_slot = d;
    }
    if (!create || !free_slot)
        return NULL;
    memset(free_slot, 0, sizeof *free_slot);
    free_slot->used = 1;
    free_slot->number = number;
    return free_slot;
}

static void modlink_init(struct db *d, int channel, int ip)
{
    unsigned int *w = d->w;

    memset(w, 0, sizeof d->w);
    d->modlink = 1;
    w[0] = 1297040451;
    w[1] = 1;
    w[2] = 2008100;
    w[3] = channel;
    w[4] = ip ? 0 : 485;
    w[5] = 3;
    w[6] = 821;
    w[7] = 500;
    w[8] = 2;
    w[9] = ip ? 4 : 1;
    w[W_HS] = HS_FREE;
}

/* One line of _System.sy5; a ModLink gateway symbol adds its block. */
static void gateway_line(const char *s, const char *e)
{
    char line[256], *f[4], *p = line, *dot;
    const char *name;
    struct db *d;
    long num, db;
    int nf = 0, ip, len;

    if (e - s >= (long)sizeof line || strncmp(s, "s.NgbMod", 8))
        return;
    memcpy(line, s, e - s);
    line[e - s] = 0;
    while (nf < 4 && p) {           /* fields split on single spaces */
        f[nf++] = p;
        if ((p = strchr(p, ' ')))
            *p++ = 0;
    }
    name = f[0];
    len = strlen(name);
    /* At least "s.NgbMod.SL" and ".gateway". */
    if (nf < 4 || len < 19 || strcmp(name + len - 8, ".gateway"))
        return;
    if (!strncasecmp(name + 9, "SL", 2))
        ip = 0;
    else if (!strncasecmp(name + 9, "IP", 2))
        ip = 1;
    else
        return;
    dot = strrchr(name, '.');
    if (int_of(name + 11, dot, &num)) {
        if (num == 1001 || num == 1002)
            num = 0;
    } else if (int_of(name + 13, dot, &num))
        num += 2000;
    else
        return;
    if (!int_of(f[3], f[3] + strlen(f[3]), &db))
        return;
    d = find_db(db, 1);
    if (d && !d->modlink)
        modlink_init(d, num, ip);
}

/* Learns the ModLink blocks from _System.sy5 in the folder of ini. */
static void learn_blocks(const char *ini)
{
    char *dir = unix_path(ini), *slash, *path, line[1024];
    FILE *f;

    if (!dir)
        return;
    slash = strrchr(dir, '/');
    if (slash)
        slash[1] = 0;
    else
        dir[0] = 0;
    path = malloc(strlen(dir) + sizeof "_System.sy5");
    if (path) {
        sprintf(path, "%s_System.sy5", dir);
        if ((f = fopen(path, "r"))) {
            while (fgets(line, sizeof line, f))
                gateway_line(line, line + strcspn(line, "\r\n"));
            fclose(f);
        }
    }
    free(path);
    free(dir);
}

/* ---- the Modbus table and requests ---- */

static void table_init(void)
{
    int i;

    for (i = 0; i < TABLE; i++) {
        holding[i] = 100 + i;
        inregs[i] = 200 + i;
        coils[i] = i % 2 == 0;
        inputs[i] = i % 3 == 0;
    }
    table_ready = 1;
}

static int fail(unsigned int *w, int code, int arg)
{
    w[31] = 0;
    w[32] = code;
    w[33] = arg;
    return 0;
}

/* n items from addr: n within 1..max and the range inside the table. */
static int in_range(unsigned int *w, int addr, int n, int max)
{
    if (n < 1 || n > max)
        return fail(w, ERR_NB_OF_DATA, n);
    if (addr < 0 || addr >= TABLE || n > TABLE - addr)
        return fail(w, ERR_ADDRESS, addr >= 0 && addr < TABLE ? TABLE : addr);
    return 1;
}

/* Register k of FC16 data: two per word, even k in the upper half. */
static unsigned short reg_at(const unsigned int *w, int k)
{
    return k % 2 ? w[32 + k / 2] & 0xFFFF : w[32 + k / 2] >> 16;
}

static void reply_regs(unsigned int *w, const unsigned short *t, int addr, int n)
{
    int k;

    memset(w + 32, 0, (n + 1) / 2 * sizeof *w);
    for (k = 0; k < n; k++)
        w[32 + k / 2] |= (unsigned int)t[addr + k] << (k % 2 ? 0 : 16);
    w[31] = 2 * n;
}

static void reply_bits(unsigned int *w, const unsigned char *t, int addr, int n)
{
    int k;

    /* One word more than needed: the reader looks one bit past the count. */
    memset(w + 32, 0, (n / 32 + 1) * sizeof *w);
    for (k = 0; k < n; k++)
        if (t[addr + k])
            w[32 + k / 32] |= 1u << (k % 32);
    w[31] = (n + 7) / 8;
}

/* Runs the request in words 17..25 and 31..; 1 when executed. */
static int modbus_request(unsigned int *w)
{
    int fn = w[23], addr = w[24], n = w[25], k;

    if (!table_ready)
        table_init();
    switch (fn) {
    case 1:
    case 2:
        if (!in_range(w, addr, n, 2000))
            return 0;
        reply_bits(w, fn == 1 ? coils : inputs, addr, n);
        return 1;
    case 3:
    case 4:
        if (!in_range(w, addr, n, 125))
            return 0;
        reply_regs(w, fn == 3 ? holding : inregs, addr, n);
        return 1;
    case 5:
        if (!in_range(w, addr, 1, 1))
            return 0;
        coils[addr] = (w[32] >> 24) != 0;
        break;
    case 6:
        if (!in_range(w, addr, 1, 1))
            return 0;
        holding[addr] = w[32] >> 16;
        break;
    case 15:
        if (!in_range(w, addr, n, 1968))
            return 0;
        for (k = 0; k < n; k++)
            coils[addr + k] = (w[32 + k / 32] >> (31 - k % 32)) & 1;
        break;
    case 16:
    case 23:
        if (!in_range(w, addr, n, fn == 16 ? 123 : 121))
            return 0;
        for (k = 0; k < n; k++)
            holding[addr + k] = reg_at(w, k);
        if (fn == 23) {
            reply_regs(w, holding, addr, n);
            return 1;
        }
        break;
    default:
        return fail(w, ERR_FUNCTION, fn);
    }
    w[31] = 0;
    return 1;
}

/* The driver's answer to the handshake word the client wrote. */
static void driver_react(unsigned int *w)
{
    switch (w[W_HS]) {
    case HS_ENDED:
        w[W_HS] = HS_FREE;
        break;
    case HS_REQUESTLINK:
    case HS_KEEPALIVE:
        w[W_HS] = HS_READY;
        break;
    case HS_CHANGEPORT:
        w[7] = w[17];
        w[8] = w[18];
        w[5] = w[19];
        w[6] = w[20];
        w[W_HS] = HS_ENDCHANGEPORT;
        break;
    case HS_MODSNDREQ:
        w[W_HS] = modbus_request(w) ? HS_MODFNCEXECUTED : HS_ENDWITHERROR;
        break;
    }
}

/* ---- channel setup ---- */

/* Fills data from the setup keys of section; fails when none of them can be
   read there (no file, no section, no key). */
static int read_setup(const char *file, const char *section, struct pcdopendata *data)
{
    struct pcdopendata setup;
    char value[64];
    unsigned int a, b, c, d;
    char *base;
    size_t i;
    int found = 0;

    if (!file || !section || !data)
        return PCD_CANTOPEN;
    setup = *data;
    for (i = 0; i < N_KEYS; i++) {
        base = (char *)&setup + setup_keys[i].off;
        /* "\n" marks a missing key: no INI value holds an end of line. */
        GetPrivateProfileStringA(section, setup_keys[i].name, "\n", value, sizeof value, file);
        if (value[0] == '\n')
            value[0] = 0;
        else
            found = 1;
        switch (setup_keys[i].kind) {
        case K_STR:
            snprintf(base, 64, "%s", value);
            break;
        case K_U32:
            *(unsigned int *)base = strtoul(value, NULL, 10);
            break;
        case K_S16:
            *(short *)base = strtol(value, NULL, 10);
            break;
        case K_U16:
            *(unsigned short *)base = strtoul(value, NULL, 10);
            break;
        }
    }
    if (!found)
        return PCD_CANTOPEN;
    if (sscanf(setup.DeviceName, "%u.%u.%u.%u", &a, &b, &c, &d) == 4)
        setup.ReqStation.IpAddress = a << 24 | (b & 255) << 16 | (c & 255) << 8 | (d & 255);
    snprintf(setup.Section, sizeof setup.Section, "%s", section);
    *data = setup;
    learn_blocks(file);
    setup_read = 1;
    return PCD_OK;
}

int PcdRdChanSetupFromIni(const char *file, const char *section, struct pcdopendata *data)
{
    return read_setup(file, section, data);
}

int PcdRdChanSetupFromIniEx(const char *channel_ini, const char *ini, const char *app_name,
                            struct pcdopendata *data)
{
    (void)channel_ini;
    return read_setup(ini, app_name, data);
}

/* The value text of setup key i in data. */
static void key_value(size_t i, const struct pcdopendata *data, char *out, size_t size)
{
    const char *base = (const char *)data + setup_keys[i].off;

    switch (setup_keys[i].kind) {
    case K_STR:
        snprintf(out, size, "%.63s", base);
        break;
    case K_U32:
        snprintf(out, size, "%u", *(const unsigned int *)base);
        break;
    case K_S16:
        snprintf(out, size, "%d", *(const short *)base);
        break;
    case K_U16:
        snprintf(out, size, "%u", *(const unsigned short *)base);
        break;
    }
}

/* Writes the setup keys into section of file, as WritePrivateProfileString
   does: other lines are kept, a missing file or section is added. */
int PcdWrChanSetupToIni(const char *file, const char *section, const struct pcdopendata *data)
{
    char value[64];
    size_t i;

    if (!file || !section || !*section || !data)
        return PCD_BADPARM;
    for (i = 0; i < N_KEYS; i++) {
        key_value(i, data, value, sizeof value);
        if (!WritePrivateProfileStringA(section, setup_keys[i].name, value, file))
            return PCD_WRERROR;
    }
    return PCD_OK;
}

/* ---- connection, status and data blocks ---- */

int PcdConnectChannel(int *conn, struct pcdopendata *data, int word, int wind)
{
    (void)word;
    (void)wind;
    if (!conn || !data)
        return PCD_BADPARM;
    if (!setup_read)
        return PCD_NOTOPEN;
    *conn = HANDLE;
    connected = 1;
    return PCD_OK;
}

int PcdDisconnectChannel(int conn, int word, int wind)
{
    (void)conn;
    (void)word;
    (void)wind;
    connected = 0;
    return PCD_OK;
}

int PcdComClose(int conn, int word, int wind)
{
    (void)conn;
    (void)word;
    (void)wind;
    connected = 0;
    return PCD_OK;
}

int PcdRdStatus(int conn, int cpu, int *status)
{
    (void)cpu;
    if (!connected || conn != HANDLE)
        return PCD_NOTOPEN;
    if (!status)
        return PCD_BADPARM;
    *status = PCD_RUN;
    return PCD_OK;
}

int PcdGetOnboardInfo(int conn, struct onboardinfo *info)
{
    static const unsigned char mac[6] = { 0x02, 0, 0, 0, 0, 0x01 };

    if (!connected || conn != HANDLE)
        return PCD_NOTOPEN;
    if (!info)
        return PCD_BADPARM;
    memset(info, 0, sizeof *info);
    memcpy(info->SerialNumber, "10000001", 8);
    memcpy(info->MACAddress, mac, sizeof mac);
    strcpy(info->szFWVersion, "1.0.000");
    strcpy(info->szSystemName, "PCD stand-in");
    return PCD_OK;
}

/* A transfer of count words from offset fits in a DB. */
static int db_range_ok(int offset, int count)
{
    return count >= 1 && offset >= 0 && offset < DB_WORDS && count <= DB_WORDS - offset;
}

int PcdRdDBItem(int conn, int number, int offset, int *count, int *values)
{
    struct db *d;

    if (!connected || conn != HANDLE)
        return PCD_NOTOPEN;
    if (!count || !values || !db_range_ok(offset, *count))
        return PCD_BADPARM;
    if ((d = find_db(number, 0)))
        memcpy(values, d->w + offset, *count * sizeof *values);
    else
        memset(values, 0, *count * sizeof *values);
    return PCD_OK;
}

int PcdWrDBItem(int conn, int number, int offset, int count, const int *values)
{
    struct db *d;

    if (!connected || conn != HANDLE)
        return PCD_NOTOPEN;
    if (!values || !db_range_ok(offset, count))
        return PCD_BADPARM;
    if (!(d = find_db(number, 1)))
        return PCD_WRERROR;
    memcpy(d->w + offset, values, count * sizeof *values);
    if (d->modlink && offset <= W_HS && W_HS < offset + count)
        driver_react(d->w);
    return PCD_OK;
}
