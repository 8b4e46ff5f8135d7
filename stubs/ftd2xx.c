/* Stand-in for FTDI's D2XX driver (libftd2xx.so) with simulated FT245R boards, written from the
 * calls that FT245RLRelayControl makes; it is not FTDI's driver. The plugged-in boards are the
 * comma-separated serial numbers in FT245R_BOARDS, read again whenever the driver lists or opens.
 * Each call that changes a board adds a line to the file named by FT245R_TRACE (standard error
 * when it is unset), the board's serial first. FT245R_FAIL names a call, such as FT_SetBaudRate,
 * that the open boards answer with FT_IO_ERROR, as a board that rejects it would.
 * Build: gcc -shared -fPIC -o libftd2xx.so ftd2xx.c */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <stdarg.h>
#include <stdint.h>

#define FT_OK 0
#define FT_INVALID_HANDLE 1
#define FT_DEVICE_NOT_FOUND 2
#define FT_DEVICE_NOT_OPENED 3
#define FT_IO_ERROR 4
#define FT_LIST_NUMBER_ONLY 0x80000000u
#define FT_OPEN_BY_SERIAL_NUMBER 1
#define FT_OPEN_BY_DESCRIPTION 2
#define DESCRIPTION "FT245R USB FIFO"
#define MAX_BOARDS 64

typedef unsigned int DWORD;
typedef unsigned char UCHAR;

/* Every board seen since the process started keeps its slot, so a handle (slot + 1) never names
 * another board. Unplugging closes a board; plugging it in again starts it afresh. */
struct board {
    char serial[16];
    int plugged, listed, position, open;
    UCHAR mask, mode, pins;
};

static struct board boards[MAX_BOARDS];
static int known;

static void vtrace(const struct board *b, const char *format, va_list args)
{
    const char *name = getenv("FT245R_TRACE");
    FILE *out = name ? fopen(name, "a") : stderr;
    if (!out)
        return;
    fprintf(out, "%s ", b->serial);
    vfprintf(out, format, args);
    fputc('\n', out);
    if (out != stderr)
        fclose(out);
}

static void trace(const struct board *b, const char *format, ...)
{
    va_list args;
    va_start(args, format);
    vtrace(b, format, args);
    va_end(args);
}

static int plug_in(void)
{
    const char *list = getenv("FT245R_BOARDS");
    char serial[16];
    int count = 0, i;
    for (i = 0; i < known; i++)
        boards[i].listed = 0;
    while (list && *list) {
        size_t length = strcspn(list, ",");
        snprintf(serial, sizeof serial, "%.*s", (int)length, list);
        list += length + (list[length] == ',');
        if (!*serial)
            continue;
        for (i = 0; i < known && strcmp(boards[i].serial, serial) != 0; i++)
            ;
        if (i == known) {
            if (known == MAX_BOARDS)
                break;
            known++;
        }
        if (!boards[i].plugged) {
            memset(&boards[i], 0, sizeof boards[i]);
            strcpy(boards[i].serial, serial);
        }
        boards[i].plugged = boards[i].listed = 1;
        boards[i].position = count++;
    }
    for (i = 0; i < known; i++)
        if (!boards[i].listed)
            boards[i].plugged = boards[i].open = 0;
    return count;
}

/* Finds the open board behind a handle for a call: FT_OK, FT_INVALID_HANDLE, or FT_IO_ERROR when
 * FT245R_FAIL names the call. */
static DWORD opened(void *handle, const char *call, struct board **b)
{
    uintptr_t slot = (uintptr_t)handle;
    const char *failing = getenv("FT245R_FAIL");
    if (slot < 1 || slot > (uintptr_t)known || !boards[slot - 1].open)
        return FT_INVALID_HANDLE;
    if (failing && strcmp(failing, call) == 0)
        return FT_IO_ERROR;
    *b = &boards[slot - 1];
    return FT_OK;
}

/* For a call that only reports what it was given: checks the handle, then traces. */
static DWORD report(void *handle, const char *call, const char *format, ...)
{
    struct board *b;
    DWORD status = opened(handle, call, &b);
    va_list args;
    if (status != FT_OK)
        return status;
    va_start(args, format);
    vtrace(b, format, args);
    va_end(args);
    return FT_OK;
}

DWORD FT_ListDevices(void *arg1, void *arg2, DWORD flags)
{
    int count = plug_in(), i;
    DWORD index = (DWORD)(uintptr_t)arg1;
    if (flags & FT_LIST_NUMBER_ONLY) {
        *(DWORD *)arg1 = count;
        return FT_OK;
    }
    for (i = 0; i < known; i++)
        if (boards[i].plugged && boards[i].position == (int)index) {
            strcpy(arg2, (flags & 3) == FT_OPEN_BY_SERIAL_NUMBER ? boards[i].serial : DESCRIPTION);
            return FT_OK;
        }
    return FT_DEVICE_NOT_FOUND;
}

DWORD FT_OpenEx(void *arg1, DWORD flags, void **handle)
{
    int found = 0, i;
    plug_in();
    if (flags != FT_OPEN_BY_DESCRIPTION || strcmp(arg1, DESCRIPTION) != 0)
        return FT_DEVICE_NOT_FOUND;
    for (i = 0; i < known; i++) {
        if (!boards[i].plugged)
            continue;
        found = 1;
        if (!boards[i].open) {
            boards[i].open = 1;
            *handle = (void *)(uintptr_t)(i + 1);
            trace(&boards[i], "open");
            return FT_OK;
        }
    }
    return found ? FT_DEVICE_NOT_OPENED : FT_DEVICE_NOT_FOUND;
}

DWORD FT_Close(void *handle)
{
    struct board *b;
    DWORD status = opened(handle, __func__, &b);
    if (status != FT_OK)
        return status;
    b->open = 0;
    trace(b, "close");
    return FT_OK;
}

DWORD FT_ResetDevice(void *handle)
{
    return report(handle, __func__, "reset");
}

DWORD FT_Purge(void *handle, DWORD mask)
{
    return report(handle, __func__, "purge %u", mask);
}

DWORD FT_SetBaudRate(void *handle, DWORD baud)
{
    return report(handle, __func__, "baud %u", baud);
}

DWORD FT_SetDataCharacteristics(void *handle, UCHAR bits, UCHAR stop, UCHAR parity)
{
    return report(handle, __func__, "data %u stop %u parity %u", bits, stop, parity);
}

DWORD FT_SetFlowControl(void *handle, unsigned short flow, UCHAR xon, UCHAR xoff)
{
    return report(handle, __func__, "flow %u", flow);
}

DWORD FT_SetRts(void *handle)
{
    return report(handle, __func__, "rts");
}

DWORD FT_SetDtr(void *handle)
{
    return report(handle, __func__, "dtr");
}

DWORD FT_SetBitMode(void *handle, UCHAR mask, UCHAR mode)
{
    struct board *b;
    DWORD status = opened(handle, __func__, &b);
    if (status != FT_OK)
        return status;
    b->mask = mask;
    b->mode = mode;
    trace(b, "bitmode %u %u", mask, mode);
    return FT_OK;
}

/* Nothing waits to be read. */
DWORD FT_Read(void *handle, void *buffer, DWORD wanted, DWORD *got)
{
    struct board *b;
    DWORD status = opened(handle, __func__, &b);
    if (status == FT_OK)
        *got = 0;
    return status;
}

/* In bit-bang mode (1 asynchronous, 4 synchronous) the output pins take the last byte written. */
DWORD FT_Write(void *handle, void *buffer, DWORD length, DWORD *written)
{
    struct board *b;
    DWORD status = opened(handle, __func__, &b);
    char pins[9];
    int i;
    if (status != FT_OK)
        return status;
    if ((b->mode == 1 || b->mode == 4) && length > 0) {
        b->pins = (b->pins & ~b->mask) | (((UCHAR *)buffer)[length - 1] & b->mask);
        for (i = 0; i < 8; i++)
            pins[i] = (b->pins >> (7 - i)) & 1 ? '1' : '0';
        pins[8] = 0;
        trace(b, "pins %s", pins);
    }
    *written = length;
    return FT_OK;
}
