/* Stand-in for the FTDI D2XX USB-serial driver (FTD2XX.DLL) with the instrument's two adaptors, plugged in as
 * /SDMemory/ADP600/Simulator/usb.txt names them ("controller" and/or "rfid"; no file: both), read each time
 * the devices are listed or opened, so a user can unplug and plug them while the program runs. Indexes count
 * the plugged ones:
 *   device 0  description "FT232R",             serial "A1B2C3D4E": the polarimeter controller board, 57600 8N1
 *   device 1  description "61-A56,RFID Reader", serial "R5F6G7H8J": the RFID tag reader, 9600 8N1
 * A device only understands the host at its own line settings (the driver opens at 9600 8N1).
 *
 * The controller answers the program's protocol: commands in [...] (bytes outside a frame are ignored,
 * ESC stops a measurement), replies in [...], streamed frames in <...>, lines ending LF CR. Each
 * measurement scan is made from the sample in the tube, which a user sets in a plain text file that is
 * read before every scan (and [O], [Q]), so a new sample can be put in while the program runs:
 *   /SDMemory/ADP600/Simulator/sample.txt  "<optical rotation in degrees> [<transmission in %>]",
 *       e.g. "12.345" or "-3.2 40". No file: an empty tube (0 degrees, 100 %). Rotations are taken
 *       modulo 180 degrees into -90..90, as a polariser cannot tell them apart. Below 2 % transmission
 *       the detector gain cannot make up for the sample, and the controller reports "Sample too dark".
 * The controller finds the null when a measurement starts and centres each of its scans there, so a
 * sample changed during a measurement leaves its trough off the middle of the later scans.
 * The RFID reader presents the tag id written on the first line of
 *   /SDMemory/ADP600/Simulator/rfid.txt    e.g. "04A1B2C3D5"
 * Each time that file is written while the reader is open counts as a tag put on the reader once: the
 * reader sends the id followed by CR.
 *
 * Replies are queued when a command is written and read back with FT_GetStatus / FT_Read. A measurement
 * streams its frames over time (a point per millisecond), so that ESC can stop it midway. */
#define _GNU_SOURCE
#include <locale.h>
#include <math.h>
#include <pthread.h>
#include <stdarg.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <time.h>

typedef uint32_t DWORD;
typedef uint32_t FT_STATUS;
typedef void *FT_HANDLE;

enum { FT_OK = 0, FT_INVALID_HANDLE = 1, FT_DEVICE_NOT_FOUND = 2, FT_DEVICE_NOT_OPENED = 3,
       FT_INVALID_PARAMETER = 6, FT_NOT_SUPPORTED = 17 };
#define FT_LIST_NUMBER_ONLY 0x80000000u
#define FT_LIST_BY_INDEX 0x40000000u
#define FT_OPEN_BY_DESCRIPTION 2u
#define FT_PURGE_RX 1u
#define FT_PURGE_TX 2u

#define SAMPLE_FILE "/SDMemory/ADP600/Simulator/sample.txt"
#define RFID_FILE "/SDMemory/ADP600/Simulator/rfid.txt"
#define USB_FILE "/SDMemory/ADP600/Simulator/usb.txt"
#define FIRMWARE "37-660.01.05.0"
#define DEG_PER_STEP 0.01       /* polariser steps: 100-tooth gear, the program's default 1/gearteeth */
#define POLARISER_LIMIT 18000   /* mechanical travel either side of home, in steps */
#define FLOOR 200.0             /* detector counts at the null: dark current and residual light */
#define SPAN 2800.0             /* counts added at the scan edges once the detector gain is set */
#define MIN_TRANSMISSION 2.0    /* %: below it the gain runs out and the sample is too dark */
#define POINT_SECONDS 0.001     /* per scan point */
#define TURN_SECONDS 0.02       /* move to the start of a scan */

struct device {
    const char *serial, *description;
    int controller;                       /* 1: polarimeter controller, 0: RFID reader */
    DWORD line_baud;                      /* the device's own line settings, 8N1 */
    int open;
    DWORD baud, read_timeout;
    unsigned char bits, stop, parity;
    unsigned char *rx; size_t rxlen, rxcap;   /* bytes waiting for the host */
    char frame[256]; int framelen, inframe;   /* command being received */
};

static struct device devices[] = {
    { "A1B2C3D4E", "FT232R", 1, 57600 },
    { "R5F6G7H8J", "61-A56,RFID Reader", 0, 9600 },
};
#define NDEVICES (int)(sizeof devices / sizeof devices[0])

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;

/* Controller state that lasts while the board is powered. */
static struct { int position, filter, lamp, fans, phase, pulse; } board = { 0, 0, 0, 0, 3000, 3000 };

/* The measurement being streamed. */
static struct {
    int active, scans, steps, scan, point, centre;
    double null, transmission, due;
} meas;

struct sample { double rotation, transmission; };

/* The tag file as last seen by the reader. */
static struct { int exists; struct timespec mtime; char id[64]; } tag;

static uint32_t noise_state = 2463534242u;

static double now(void)
{
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return t.tv_sec + t.tv_nsec / 1e9;
}

static int line_ok(struct device *d)
{
    return d->baud == d->line_baud && d->bits == 8 && d->stop == 0 && d->parity == 0;
}

static void queue(struct device *d, const char *format, ...)
{
    char text[4096];
    va_list args;
    int n;
    va_start(args, format);
    n = vsnprintf(text, sizeof text, format, args);
    va_end(args);
    if (n <= 0) return;
    if (d->rxlen + n > d->rxcap) {
        d->rxcap = (d->rxlen + n) * 2;
        d->rx = realloc(d->rx, d->rxcap);
    }
    memcpy(d->rx + d->rxlen, text, n);
    d->rxlen += n;
}

static struct sample read_sample(void)
{
    struct sample s = { 0, 100 };
    FILE *f = fopen(SAMPLE_FILE, "r");
    if (f) {
        if (fscanf(f, "%lf", &s.rotation) != 1) s.rotation = 0;
        else if (fscanf(f, " %lf", &s.transmission) != 1) s.transmission = 100;
        fclose(f);
    }
    s.rotation = fmod(s.rotation + 90, 180);
    if (s.rotation < 0) s.rotation += 180;
    s.rotation -= 90;
    if (s.transmission < 0) s.transmission = 0;
    return s;
}

/* Detector counts with the polariser at x steps, the null (crossed polariser) at null steps and the
 * gain set so that edge steps off the null read FLOOR + SPAN. Malus's law: the light passed grows as
 * sin^2 of the angle from the null. Too dark a sample leaves a shallow trough; noise grows with gain. */
static int counts(double x, double null, int edge, double transmission, int noisy)
{
    double gain = transmission < MIN_TRANSMISSION ? transmission / MIN_TRANSMISSION : 1;
    double s = sin((x - null) * DEG_PER_STEP * M_PI / 180) / sin(edge * DEG_PER_STEP * M_PI / 180);
    double y = FLOOR + SPAN * gain * s * s;
    if (noisy) {
        noise_state ^= noise_state << 13; noise_state ^= noise_state >> 17; noise_state ^= noise_state << 5;
        y += (noise_state / 4294967296.0 * 2 - 1) * 1.5 * sqrt(100 / fmax(transmission, MIN_TRANSMISSION));
    }
    y = round(y);
    return y < 0 ? 0 : y > 4095 ? 4095 : (int)y;
}

static int pmt_setting(double transmission)
{
    double g = 255 * MIN_TRANSMISSION / fmax(transmission, 0.01);
    return g > 255 ? 255 : (int)round(g);
}

static int pot_value(void) { return 2048 + board.position / 8; }

/* Queues the frames that are due: steps <n x y> points per scan, then <m scan steps>, and after the
 * last scan <t scans steps>. A too dark sample ends after its first scan's points with an error. */
static void stream(struct device *d)
{
    double t = now();
    while (meas.active && meas.due <= t) {
        if (meas.point < meas.steps) {
            int x = meas.centre - meas.steps / 2 + meas.point;
            if (meas.point == 0) {
                struct sample s = read_sample();
                meas.null = s.rotation / DEG_PER_STEP;
                meas.transmission = s.transmission;
            }
            queue(d, "<n %d %d>\n\r", x, counts(x, meas.null, meas.steps / 2, meas.transmission, 1));
            board.position = x;
            meas.point++;
            meas.due += POINT_SECONDS;
        } else if (meas.transmission < MIN_TRANSMISSION) {
            queue(d, "[Error - Sample too dark]\n\r");
            meas.active = 0;
        } else {
            meas.scan++;
            queue(d, "<m %d %d>\n\r", meas.scan, meas.steps);
            meas.point = 0;
            meas.due += TURN_SECONDS;
            if (meas.scan == meas.scans) {
                queue(d, "<t %d %d>\n\r", meas.scans, meas.steps);
                meas.active = 0;
            }
        }
    }
}

static void start_measurement(int scans, int steps)
{
    struct sample s = read_sample();
    meas.active = 1;
    meas.scans = scans;
    meas.steps = steps;
    meas.scan = meas.point = 0;
    meas.null = s.rotation / DEG_PER_STEP;
    meas.centre = (int)lround(meas.null);
    meas.transmission = s.transmission;
    meas.due = now() + TURN_SECONDS;
}

static const char *diag_labels[] = {
    "CPU 1.2V reference.......", "CPU 0V analog ground.....", "CPU 3.3V analog supply...",
    "CPU 1.65V battery........", "PCB 3.3V reference.......", "PCB 3.3V logic supply....",
    "PCB ref ground (Volts)...", "PCB 5V analogue supply...", "PCB 12.0V supply.........",
    "Lamp supply (Volts)......", "Lamp positive sense line.", "Lamp negative sense line.",
    "Lamp voltage.............", "Lamp on current (Amps)...", "Lamp off current (Amps)..",
    "PMT HT voltage...........", "PMT TIA range............", "PMT gain setting.........",
    "PMT current (uA).........", "HOME sensor position.....", "..position change of 50..",
    "Polariser step counter...", "Polariser angle ('A).....", "Filter limit switch......",
    "Temp probe 1 (Raw).......", "Temp probe 1 ('C)........", "Temp probe 2 (Raw).......",
    "Temp probe 2 ('C)........", "Fans - power cycle......."
};

/* "[" + one "label value" line per check, joined by LF CR + "]". The polariser angle is in the
 * controller's own units: half a degree each, as its gear has twice the teeth of the polariser's. */
static void diagnostics(struct device *d)
{
    char values[29][32];
    struct sample s = read_sample();
    int i;
    snprintf(values[0], 32, "1.201");
    snprintf(values[1], 32, "0.002");
    snprintf(values[2], 32, "3.301");
    snprintf(values[3], 32, "1.652");
    snprintf(values[4], 32, "3.298");
    snprintf(values[5], 32, "3.302");
    snprintf(values[6], 32, "0.061");
    snprintf(values[7], 32, "5.012");
    snprintf(values[8], 32, "12.03");
    snprintf(values[9], 32, "6.02");
    snprintf(values[10], 32, "%.2f", board.lamp ? 5.98 : 6.02);
    snprintf(values[11], 32, "%.2f", board.lamp ? 0.04 : 0.00);
    snprintf(values[12], 32, "%.2f", board.lamp ? 5.94 : 0.00);
    snprintf(values[13], 32, "1.72");
    snprintf(values[14], 32, "0.02");
    snprintf(values[15], 32, "650");
    snprintf(values[16], 32, "3");
    snprintf(values[17], 32, "%d", pmt_setting(s.transmission));
    snprintf(values[18], 32, "%.3f", board.lamp ? 0.850 : 0.002);
    snprintf(values[19], 32, "2048");
    snprintf(values[20], 32, "52");
    snprintf(values[21], 32, "%d", board.position);
    snprintf(values[22], 32, "%.3f", board.position * DEG_PER_STEP / 2);
    snprintf(values[23], 32, "Detected");
    snprintf(values[24], 32, "1843");
    snprintf(values[25], 32, "25.1");
    snprintf(values[26], 32, "1851");
    snprintf(values[27], 32, "24.8");
    snprintf(values[28], 32, "OK");
    queue(d, "[");
    for (i = 0; i < 29; i++) queue(d, "%s%s %s", i ? "\n\r" : "", diag_labels[i], values[i]);
    queue(d, "]");
}

/* One command, the text between its brackets. Replies that the host reads up to their closing
 * bracket (<R>, [r]'s [OK], the diagnostics block, an [O] error) get no LF CR after it: the host would
 * take those two bytes as the reply to its next command. */
static void command(struct device *d, const char *text)
{
    int a, b, m[8], n;
    struct sample s;
    while (*text == ' ' || *text == '\n' || *text == '\r') text++;
    switch (text[0]) {
    case 'V':
        queue(d, "[" FIRMWARE "]\n\r");
        break;
    case 'v':
        queue(d, board.lamp ? "[OK]\n\r" : "[Error - The lamp is off]\n\r");
        break;
    case 'F':
        board.fans = atoi(text + 1) & 1;
        queue(d, "[F%d]\n\r", board.fans);
        break;
    case 'L':
        board.lamp = atoi(text + 1) & 1;
        queue(d, "[L%d]\n\r", board.lamp);
        break;
    case 'R':
        if (sscanf(text + 1, "%d %d", &a, &b) != 2 || (a == 0 && abs(b) > POLARISER_LIMIT)) {
            queue(d, "[Error - Invalid parameters]\n\r");
        } else {
            if (a == 0) board.position = b; else board.filter = b;
            queue(d, "<R>");
        }
        break;
    case 'Q':
        s = read_sample();
        queue(d, "[Q %d %d %d %d %d]\n\r", board.position, pmt_setting(s.transmission), 3, pot_value(),
              counts(board.position, s.rotation / DEG_PER_STEP, 200, s.transmission, 0));
        break;
    case 'H':
        board.position = 0;
        queue(d, "<h0>\n\r<h1>\n\r");
        break;
    case 'r':
        board.position = 0;
        queue(d, "[OK]");
        break;
    case 'u':
        if (sscanf(text + 1, "%d %d", &a, &b) == 2) { board.phase = a; board.pulse = b; queue(d, "[OK]\n\r"); }
        else queue(d, "[Error - Invalid parameters]\n\r");
        break;
    case 'p':
        queue(d, "[ %d]\n\r", pot_value());
        break;
    case 'O':
        s = read_sample();
        if (s.transmission < MIN_TRANSMISSION) {
            queue(d, "[Error - Sample too dark]");
        } else {
            board.position = (int)lround(s.rotation / DEG_PER_STEP);
            queue(d, "<o>\n\r[OK]\n\r");
        }
        break;
    case 'C':
        diagnostics(d);
        break;
    case 'M':
        n = sscanf(text + 1, "%d %d %d %d %d %d %d %d", &m[0], &m[1], &m[2], &m[3], &m[4], &m[5], &m[6], &m[7]);
        if (n < 2 || m[0] < 1 || m[0] > 10 || m[1] < 10 || m[1] > 1000) queue(d, "[Error - Invalid parameters]\n\r");
        else start_measurement(m[0], m[1]);
        break;
    default:
        queue(d, "[Error - Unknown command]\n\r");
    }
}

/* A byte from the host to the controller. */
static void controller_byte(struct device *d, unsigned char c)
{
    if (c == 27) {
        d->inframe = 0;
        if (meas.active) {
            meas.active = 0;
            queue(d, "[Error - The reading has been stopped]\n\r");
        }
    } else if (c == '[' || c == '<') {
        d->inframe = 1;
        d->framelen = 0;
    } else if (!d->inframe || c == 0) {
        return;
    } else if (c == ']' || c == '>') {
        locale_t c_locale = newlocale(LC_NUMERIC_MASK, "C", (locale_t)0), old = uselocale(c_locale);
        d->frame[d->framelen] = 0;
        d->inframe = 0;
        command(d, d->frame);
        uselocale(old);
        freelocale(c_locale);
    } else if (d->framelen < (int)sizeof d->frame - 1) {
        d->frame[d->framelen++] = c;
    }
}

/* The reader sends the tag id when the tag file has been written since it last looked. */
static void rfid_look(struct device *d, int send)
{
    struct stat st;
    char id[64] = "";
    int exists = stat(RFID_FILE, &st) == 0;
    FILE *f;
    if (exists && (f = fopen(RFID_FILE, "r"))) {
        if (!fgets(id, sizeof id, f)) id[0] = 0;
        id[strcspn(id, "\r\n \t")] = 0;
        fclose(f);
    }
    if (exists && (!tag.exists || st.st_mtim.tv_sec != tag.mtime.tv_sec || st.st_mtim.tv_nsec != tag.mtime.tv_nsec
                   || strcmp(id, tag.id)) && id[0] && send && line_ok(d))
        queue(d, "%s\r", id);
    tag.exists = exists;
    if (exists) tag.mtime = st.st_mtim;
    strcpy(tag.id, id);
}

/* Brings the device's output up to date: the measurement stream, or a tag put on the reader. */
static void update(struct device *d)
{
    if (d->controller) stream(d);
    else rfid_look(d, 1);
}

static struct device *device(FT_HANDLE handle)
{
    int i;
    for (i = 0; i < NDEVICES; i++)
        if (handle == &devices[i] && devices[i].open) return &devices[i];
    return 0;
}

/* The index-th device plugged in, or 0. */
static struct device *plugged(int index)
{
    char text[256] = "";
    FILE *f = fopen(USB_FILE, "r");
    int i;
    if (f) { text[fread(text, 1, sizeof text - 1, f)] = 0; fclose(f); }
    for (i = 0; i < NDEVICES; i++)
        if ((!f || strstr(text, devices[i].controller ? "controller" : "rfid")) && index-- == 0) return &devices[i];
    return 0;
}

FT_STATUS FT_ListDevices(void *arg1, void *arg2, DWORD flags)
{
    struct device *d;
    DWORD n = 0;
    if (flags & FT_LIST_NUMBER_ONLY) {
        if (!arg1) return FT_INVALID_PARAMETER;
        while (plugged(n)) n++;
        *(DWORD *)arg1 = n;
        return FT_OK;
    }
    if (!(flags & FT_LIST_BY_INDEX)) return FT_NOT_SUPPORTED;
    if (!(d = plugged((DWORD)(uintptr_t)arg1))) return FT_DEVICE_NOT_FOUND;
    if (!arg2) return FT_INVALID_PARAMETER;
    strcpy(arg2, flags & FT_OPEN_BY_DESCRIPTION ? d->description : d->serial);
    return FT_OK;
}

FT_STATUS FT_Open(int index, FT_HANDLE *handle)
{
    struct device *d = plugged(index);
    if (!d) return FT_DEVICE_NOT_FOUND;
    pthread_mutex_lock(&lock);
    if (d->open) { pthread_mutex_unlock(&lock); return FT_DEVICE_NOT_OPENED; }
    d->open = 1;
    d->baud = 9600; d->bits = 8; d->stop = 0; d->parity = 0; d->read_timeout = 0;
    d->rxlen = 0; d->inframe = 0;
    if (d->controller) meas.active = 0;
    else rfid_look(d, 0);
    *handle = d;
    pthread_mutex_unlock(&lock);
    return FT_OK;
}

FT_STATUS FT_Close(FT_HANDLE handle)
{
    struct device *d;
    pthread_mutex_lock(&lock);
    d = device(handle);
    if (d) {
        d->open = 0;
        d->rxlen = 0;
        if (d->controller) meas.active = 0;
    }
    pthread_mutex_unlock(&lock);
    return d ? FT_OK : FT_INVALID_HANDLE;
}

FT_STATUS FT_SetBaudRate(FT_HANDLE handle, DWORD baud)
{
    struct device *d;
    pthread_mutex_lock(&lock);
    if ((d = device(handle))) d->baud = baud;
    pthread_mutex_unlock(&lock);
    return d ? FT_OK : FT_INVALID_HANDLE;
}

FT_STATUS FT_SetDataCharacteristics(FT_HANDLE handle, unsigned char bits, unsigned char stop, unsigned char parity)
{
    struct device *d;
    pthread_mutex_lock(&lock);
    if ((d = device(handle))) { d->bits = bits; d->stop = stop; d->parity = parity; }
    pthread_mutex_unlock(&lock);
    return d ? FT_OK : FT_INVALID_HANDLE;
}

FT_STATUS FT_SetFlowControl(FT_HANDLE handle, unsigned short flow, unsigned char xon, unsigned char xoff)
{
    struct device *d;
    (void)flow; (void)xon; (void)xoff;
    pthread_mutex_lock(&lock);
    d = device(handle);
    pthread_mutex_unlock(&lock);
    return d ? FT_OK : FT_INVALID_HANDLE;
}

FT_STATUS FT_SetTimeouts(FT_HANDLE handle, DWORD read_timeout, DWORD write_timeout)
{
    struct device *d;
    (void)write_timeout;
    pthread_mutex_lock(&lock);
    if ((d = device(handle))) d->read_timeout = read_timeout;
    pthread_mutex_unlock(&lock);
    return d ? FT_OK : FT_INVALID_HANDLE;
}

/* Empties the receive queue (RX) and drops a command half received (TX). A measurement under way
 * goes on streaming. */
FT_STATUS FT_Purge(FT_HANDLE handle, DWORD mask)
{
    struct device *d;
    pthread_mutex_lock(&lock);
    if ((d = device(handle))) {
        if (mask & FT_PURGE_RX) d->rxlen = 0;
        if (mask & FT_PURGE_TX) d->inframe = 0;
    }
    pthread_mutex_unlock(&lock);
    return d ? FT_OK : FT_INVALID_HANDLE;
}

FT_STATUS FT_GetStatus(FT_HANDLE handle, DWORD *rxbytes, DWORD *txbytes, DWORD *events)
{
    struct device *d;
    pthread_mutex_lock(&lock);
    if ((d = device(handle))) {
        update(d);
        if (rxbytes) *rxbytes = d->rxlen;
        if (txbytes) *txbytes = 0;
        if (events) *events = 0;
    }
    pthread_mutex_unlock(&lock);
    return d ? FT_OK : FT_INVALID_HANDLE;
}

/* Waits until toread bytes have come or the read timeout (0: none) has passed, and returns what came. */
FT_STATUS FT_Read(FT_HANDLE handle, void *buffer, DWORD toread, DWORD *bytesread)
{
    struct device *d;
    struct timespec pause = { 0, 1000000 };
    double start = now();
    size_t n;
    pthread_mutex_lock(&lock);
    while ((d = device(handle))) {
        update(d);
        if (d->rxlen >= toread || (d->read_timeout && now() - start >= d->read_timeout / 1000.0)) break;
        pthread_mutex_unlock(&lock);
        nanosleep(&pause, 0);
        pthread_mutex_lock(&lock);
    }
    if (d) {
        n = d->rxlen < toread ? d->rxlen : toread;
        memcpy(buffer, d->rx, n);
        memmove(d->rx, d->rx + n, d->rxlen - n);
        d->rxlen -= n;
        if (bytesread) *bytesread = n;
    }
    pthread_mutex_unlock(&lock);
    return d ? FT_OK : FT_INVALID_HANDLE;
}

/* The controller takes every byte; the reader ignores what it is sent. */
FT_STATUS FT_Write(FT_HANDLE handle, void *buffer, DWORD towrite, DWORD *byteswritten)
{
    struct device *d;
    DWORD i;
    pthread_mutex_lock(&lock);
    if ((d = device(handle))) {
        if (d->controller) {
            stream(d);
            if (line_ok(d))
                for (i = 0; i < towrite; i++) controller_byte(d, ((unsigned char *)buffer)[i]);
        }
        if (byteswritten) *byteswritten = towrite;
    }
    pthread_mutex_unlock(&lock);
    return d ? FT_OK : FT_INVALID_HANDLE;
}
