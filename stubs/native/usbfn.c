/* Stand-in for the Windows CE USB-function libraries (TX25/TX53/TXWINCEUSBDLL.dll) through which
 * the instrument talks to a host PC over its USB device port. No host PC is attached here: the
 * port opens and closes, nothing arrives, and whatever is written is taken. */
#include "wince.h"

typedef struct { int32_t USBHandle; int32_t HandlesOpen; } DEVICEDATA;
typedef struct { int32_t ReadIntervalTimeout, WriteIntervalTimeout; } COMMTIMEOUTS;

static COMMTIMEOUTS timeouts;

int32_t WUSB_OpenPort(DEVICEDATA *d) { d->USBHandle = 1; d->HandlesOpen = 1; return 1; }
int32_t WUSB_Init(DEVICEDATA *d) { return d->HandlesOpen; }
void WUSB_ClosePort(DEVICEDATA *d) { d->USBHandle = 0; d->HandlesOpen = 0; }
int32_t WUSB_ReadData(DEVICEDATA *d, uint8_t *buffer, uint32_t length, uint32_t *read) { (void)buffer; (void)length; *read = 0; return d->HandlesOpen; }
int32_t WUSB_WriteData(DEVICEDATA *d, uint8_t *buffer, uint32_t length, uint32_t *written) { (void)buffer; *written = d->HandlesOpen ? length : 0; return d->HandlesOpen; }
int32_t WUSB_GetTimeOuts(DEVICEDATA *d, COMMTIMEOUTS *t) { (void)d; *t = timeouts; return 1; }
int32_t WUSB_SetTimeOuts(DEVICEDATA *d, COMMTIMEOUTS *t) { (void)d; timeouts = *t; return 1; }
