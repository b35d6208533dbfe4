/* Stand-in for the processor board support library (TX25/TX53/TXUL _RFM340-DLL.DLL) that the
 * instrument carries on its SD card. There is no board here: each entry point does the plain thing
 * the board would. Versions are reported as a current library and keypad driver, the real-time
 * clock is the system clock of coredll.c, UARTs, backlight and LED keep their settings and FPGA registers read back what
 * was written. Built with coredll.c into one shared library that App.config maps all three board names to. */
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
