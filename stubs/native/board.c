/* Stand-in for the processor board support library (TX25/TX53/TXUL _RFM340-DLL.DLL) that the
 * instrument carries on its SD card. There is no board here: each entry point does the plain thing
 * the board would. Versions are reported as a current library and keypad driver, the real-time
 * clock is the system clock of coredll.c, UARTs, backlight and LED keep their settings, FPGA
 * registers read back what was written, and the Peltier (TEC) controller at the end brings its
 * temperatures toward the set temperature. Built with coredll.c into one shared library that
 * App.config maps all three board names to. */
#include "wince.h"

static int32_t hardware_open, backlight = 100, power_led, uart1 = 232, uart2 = 232, uart12, last_error;
static int32_t fpga[8] = { 0x23 };

int32_t Version(int32_t *major, int32_t *minor, int32_t *release) { *major = 2; *minor = 2; *release = 0; return 1; }
int32_t OSBuild(int32_t *major, int32_t *minor, int32_t *release) { *major = 1; *minor = 0; *release = 0; return 1; }
int32_t KeyBuild(int32_t *major, int32_t *minor, int32_t *release) { *major = 9; *minor = 0; *release = 0; return 1; }
int32_t Last_Error(void) { return last_error; }

int32_t Hardware_Open(void) { hardware_open = 1; return 1; }
int32_t Hardware_Close(void) { hardware_open = 0; return 1; }

int32_t BackLight(int32_t value) { if (value < 0 || value > 100) return 0; backlight = value; return 1; }
int32_t Power_LED(int32_t state) { power_led = state; return 1; }
int32_t Presser_Status(void) { return 0; }

int32_t Uart1_232(void) { uart1 = 232; return 1; }
int32_t Uart1_485(void) { uart1 = 485; return 1; }
int32_t Uart1_Mode(int32_t mode) { (void)mode; return uart1; }
int32_t Uart2_232(void) { uart2 = 232; return 1; }
int32_t Uart2_485(void) { uart2 = 485; return 1; }
int32_t Uart2_Mode(int32_t mode) { (void)mode; return uart2; }
int32_t Uart12_Enable(void) { uart12 = 1; return 1; }
int32_t Uart12_Disable(void) { uart12 = 0; return 1; }
int32_t Uart12_Mode(int32_t mode) { (void)mode; return uart12; }

/* ReadWrite 1 reads register Address into Data, 0 writes Data to it. */
int32_t FPGA_Control(int32_t readwrite, int32_t address, int32_t *data)
{
    if (address < 0 || address > 7) return 0;
    if (readwrite == 1) *data = fpga[address];
    else if (address != 0 && address != 2 && address != 7) fpga[address] = *data;
    else return 0;
    return 1;
}

/* The board's real-time clock and the system clock (coredll.c) are one clock here. */
int32_t RTC_Read(SYSTEMTIME *st) { return GetSystemTime(st); }
int32_t RTC_Write(SYSTEMTIME *st) { return SetSystemTime(st); }

/* Peltier (TEC) controller behind the board's TEC_* entry points. Commands (first byte):
 * 'S' + int16 setpoint, uint8 enable, uint8 fan power %, int16 adjust, int16 min, int16 max
 * (temperatures in 1/100 degC, little endian) sets it up; 'R' fills RXBuffer with the 32-byte
 * reading block (4 x uint32 probe resistance in milliohm, then int16 TCont, THot, TAim (1/100 degC),
 * VOut, VOutMon (1/100 V), fan rpm, PCB degC, THot limit (1/100 degC)); 'V' gives the version
 * text. Reply[0] is ACK (6) or NAK (21). The block follows its aim (set point + adjust, within
 * min..max) and the prism follows the block, each with a time constant, while Peltier_Output is
 * on and the set-up enables it; otherwise both drift back to the room. Probes are PT100. */
#include <string.h>

#define AMBIENT 22.0
static int32_t peltier_on;
static double tec_set, tec_adjust, tec_min = 5, tec_max = 60, tec_cont = AMBIENT, tec_prism = AMBIENT, tec_vout;
static int tec_enable, tec_fan;
static struct timespec tec_last;

static double pt100(double t)
{
    double r = 1 + 3.9083e-3 * t - 5.775e-7 * t * t;
    if (t < 0) r += -4.183e-12 * (t - 100) * t * t * t;
    return 100 * r;
}

static long rnd(double v) { return (long)(v < 0 ? v - 0.5 : v + 0.5); }
static double lim(double v, double lo, double hi) { return v < lo ? lo : v > hi ? hi : v; }
static void put16(uint8_t *b, double v) { int16_t i = (int16_t)rnd(v); memcpy(b, &i, 2); }
static double get16(const uint8_t *b) { int16_t i; memcpy(&i, b, 2); return i; }

static double tec_aim(void)
{
    return lim(tec_set + tec_adjust, tec_min, tec_max);
}

/* Moves the block and the prism on by the time since the last call (first order, implicit steps). */
static void tec_advance(void)
{
    struct timespec now;
    double dt, target, tau;
    clock_gettime(CLOCK_MONOTONIC, &now);
    dt = tec_last.tv_sec ? (now.tv_sec - tec_last.tv_sec) + (now.tv_nsec - tec_last.tv_nsec) / 1e9 : 0;
    tec_last = now;
    if (dt > 600) dt = 600;
    target = peltier_on && tec_enable ? tec_aim() : AMBIENT;
    tau = peltier_on && tec_enable ? 20 : 120;
    tec_cont += (target - tec_cont) * dt / (tau + dt);
    tec_prism += (tec_cont - tec_prism) * dt / (30 + dt);
    tec_vout = peltier_on && tec_enable ? lim((target - tec_cont) * 4 + (target - AMBIENT) * 0.2, -12, 12) : 0;
}

int32_t Peltier_Output(int32_t status) { tec_advance(); peltier_on = status != 0; return 1; }

int32_t TEC_Reset(void)
{
    tec_advance();
    tec_enable = 0; tec_fan = 0; tec_set = 0; tec_adjust = 0;
    return 1;
}

int32_t TEC_Send_Command(int16_t length, uint8_t *command, int16_t rxlength, uint8_t *rx, uint8_t *reply)
{
    uint32_t rt[4];
    int i;
    reply[0] = 21;
    if (length < 1) return 0;
    tec_advance();
    switch (command[0]) {
    case 'S':
        if (length < 11) return 0;
        tec_set = get16(command + 1) / 100; tec_enable = command[3]; tec_fan = command[4];
        tec_adjust = get16(command + 5) / 100; tec_min = get16(command + 7) / 100; tec_max = get16(command + 9) / 100;
        break;
    case 'R':
        if (rxlength < 32) return 0;
        rt[0] = rnd(pt100(tec_prism) * 1000);
        for (i = 1; i < 4; i++) rt[i] = rnd(pt100(AMBIENT) * 1000);
        memcpy(rx, rt, 16);
        put16(rx + 16, tec_cont * 100);
        put16(rx + 18, (AMBIENT + (tec_vout < 0 ? -tec_vout : tec_vout) * 1.5) * 100);
        put16(rx + 20, (tec_enable ? tec_aim() : tec_set) * 100);
        put16(rx + 22, tec_vout * 100);
        put16(rx + 24, tec_vout * 100);
        put16(rx + 26, peltier_on ? tec_fan * 30 : 0);
        put16(rx + 28, 30);
        put16(rx + 30, 6000);
        break;
    case 'V':
        if (rxlength < 13) return 0;
        memcpy(rx, "22-679.01.00", 13);
        break;
    default:
        return 0;
    }
    reply[0] = 6;
    return 1;
}

/* Printers on the board's USB host port and parallel (LPT) port. The paper is a file on the SD card:
 * what the program prints is appended, byte for byte, to /SDMemory/ADP600/Printer/usbprinter.txt
 * or lptprinter.txt, where it can be read back. The parallel port always reports a ready printer. */
#include <stdio.h>
#include <sys/stat.h>

#define PRINTER_FOLDER "/SDMemory/ADP600/Printer"

static int32_t printer_append(const char *name, int32_t length, const uint8_t *buffer)
{
    char path[256];
    FILE *f;
    size_t written;
    if (length < 0 || (length > 0 && !buffer)) return 0;
    mkdir(PRINTER_FOLDER, 0755);
    snprintf(path, sizeof path, "%s/%s", PRINTER_FOLDER, name);
    if (!(f = fopen(path, "ab"))) return 0;
    written = length ? fwrite(buffer, 1, (size_t)length, f) : 0;
    if (fclose(f) != 0 || written != (size_t)length) return 0;
    return 1;
}

int32_t USB_Printer_Print(int32_t length, uint8_t *buffer) { return printer_append("usbprinter.txt", length, buffer); }
int32_t LPT_Print(int32_t length, uint8_t *buffer) { return printer_append("lptprinter.txt", length, buffer); }

/* Status register of a ready printer: not busy (bit 7), no acknowledge pulse (bit 6), paper in
 * (bit 5 clear), selected (bit 4), no error (bit 3). */
int32_t LPT_Status(void) { return 0xD8; }
int32_t LPT_Reset(void) { return 1; }
