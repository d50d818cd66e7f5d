/*
 * Stand-in, for running under Mono on Linux, for the Windows functions that the program declares
 * (hid.dll, setupapi.dll, kernel32.dll, user32.dll) and for the USB HID DMX512 demoboard itself.
 * It is neither Windows nor the board: the attached HIDs are listed in the environment variable
 * DMX_HID_DEVICES as VID:PID pairs in hex, "04CC:0801 046D:C077" for the board and a mouse, and
 * what it does is written as lines to the file named by DMX_STUB_LOG, or to standard output.
 * The board (04CC:0801) keeps the levels of its 512 DMX channels; any other HID acts as a mouse.
 */
#include <stdarg.h>
#include <stddef.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

typedef unsigned char BOOLEAN;
typedef int BOOL;
typedef unsigned int DWORD;
typedef struct { DWORD Data1; unsigned short Data2, Data3; unsigned char Data4[8]; } GUID;

typedef struct { DWORD Size; unsigned short VendorID, ProductID, VersionNumber; } HIDD_ATTRIBUTES;
typedef struct {
    unsigned short Usage, UsagePage, InputReportByteLength, OutputReportByteLength,
        FeatureReportByteLength, Reserved[17], Counts[10];
} HIDP_CAPS;
typedef struct { DWORD cbSize; GUID InterfaceClassGuid; DWORD Flags; uintptr_t Reserved; } SP_DEVICE_INTERFACE_DATA;
typedef struct { DWORD cbSize; char DevicePath[1]; } SP_DEVICE_INTERFACE_DETAIL_DATA_A;
typedef struct { DWORD dbcc_size, dbcc_devicetype, dbcc_reserved; GUID dbcc_classguid; char dbcc_name[1]; } DEV_BROADCAST_DEVICEINTERFACE_A;

#define MAX_DEVICES 32
#define MAX_OPEN 64
#define PATH_LENGTH 64
#define BOARD_VENDOR 0x04CC
#define BOARD_PRODUCT 0x0801
#define BOARD_REPORT_LENGTH 4
#define DMX_CHANNELS 512
#define HIDP_STATUS_SUCCESS 0x00110000
#define HIDP_STATUS_INVALID_PREPARSED_DATA 0xC0110001u

struct device { unsigned short vendor, product; char path[PATH_LENGTH]; };
struct device_info_set { int count; struct device devices[MAX_DEVICES]; };

static const GUID hid_guid = { 0x4D1E55B2, 0xF16F, 0x11CF, { 0x88, 0xCB, 0x00, 0x11, 0x11, 0x00, 0x00, 0x30 } };
static struct { int handle; char path[PATH_LENGTH]; } open_files[MAX_OPEN];
static intptr_t notifications[MAX_OPEN];
static int next_handle = 100;
static intptr_t next_notification = 1;
static unsigned char dmx_levels[DMX_CHANNELS + 1];

static void report(const char *format, ...)
{
    const char *name = getenv("DMX_STUB_LOG");
    FILE *out = name ? fopen(name, "a") : stdout;
    va_list args;
    if (!out)
        return;
    va_start(args, format);
    vfprintf(out, format, args);
    va_end(args);
    fputc('\n', out);
    if (name)
        fclose(out);
    else
        fflush(out);
}

/* The HIDs attached now, each with a path made of its IDs and its rank among equal IDs. */
static int attached_devices(struct device *devices)
{
    const char *list = getenv("DMX_HID_DEVICES");
    char copy[512], *word, *rest;
    int count = 0, i, same;
    snprintf(copy, sizeof copy, "%s", list ? list : "");
    for (word = strtok_r(copy, ", ", &rest); word && count < MAX_DEVICES; word = strtok_r(NULL, ", ", &rest)) {
        struct device *d = &devices[count];
        if (sscanf(word, "%hx:%hx", &d->vendor, &d->product) != 2)
            continue;
        for (i = same = 0; i < count; i++)
            same += devices[i].vendor == d->vendor && devices[i].product == d->product;
        snprintf(d->path, PATH_LENGTH, "\\\\?\\hid#vid_%04x&pid_%04x#%d", d->vendor, d->product, same);
        count++;
    }
    return count;
}

/* The attached device with that path, or NULL. */
static struct device *attached(const char *path, struct device *found)
{
    struct device devices[MAX_DEVICES];
    int count = attached_devices(devices), j;
    for (j = 0; path && j < count; j++)
        if (!strcasecmp(devices[j].path, path))
            return memcpy(found, &devices[j], sizeof *found);
    return NULL;
}

/* The attached device that an open handle refers to, or NULL. */
static struct device *device_of(int handle, struct device *found)
{
    int i;
    for (i = 0; i < MAX_OPEN; i++)
        if (open_files[i].handle == handle && handle)
            return attached(open_files[i].path, found);
    return NULL;
}

static int is_board(const struct device *d)
{
    return d->vendor == BOARD_VENDOR && d->product == BOARD_PRODUCT;
}

static int open_count(void)
{
    int i, count = 0;
    for (i = 0; i < MAX_OPEN; i++)
        count += open_files[i].handle != 0;
    return count;
}

/* kernel32.dll */

int CreateFileA(const char *path, DWORD access, DWORD share, void *security, DWORD disposition, DWORD flags, int template_file)
{
    struct device d;
    int i;
    if (!attached(path, &d))
        return -1;
    for (i = 0; i < MAX_OPEN; i++)
        if (!open_files[i].handle) {
            open_files[i].handle = next_handle++;
            snprintf(open_files[i].path, PATH_LENGTH, "%s", d.path);
            report("CreateFile %s = %d", path, open_files[i].handle);
            return open_files[i].handle;
        }
    return -1;
}

BOOL CloseHandle(int handle)
{
    int i;
    for (i = 0; i < MAX_OPEN; i++)
        if (open_files[i].handle == handle && handle) {
            open_files[i].handle = 0;
            report("CloseHandle %d, %d handles open", handle, open_count());
            return 1;
        }
    return 0;
}

/* setupapi.dll */

void *SetupDiGetClassDevsA(const GUID *class_guid, const char *enumerator, void *parent, DWORD flags)
{
    struct device_info_set *set = calloc(1, sizeof *set);
    if (!memcmp(class_guid, &hid_guid, sizeof hid_guid))
        set->count = attached_devices(set->devices);
    return set;
}

BOOL SetupDiEnumDeviceInterfaces(struct device_info_set *set, void *info, const GUID *class_guid, DWORD index,
    SP_DEVICE_INTERFACE_DATA *data)
{
    if (index >= (DWORD)set->count || data->cbSize != sizeof *data)
        return 0;
    data->InterfaceClassGuid = *class_guid;
    data->Flags = 1;
    data->Reserved = index + 1;
    return 1;
}

BOOL SetupDiGetDeviceInterfaceDetailA(struct device_info_set *set, SP_DEVICE_INTERFACE_DATA *data,
    SP_DEVICE_INTERFACE_DETAIL_DATA_A *detail, DWORD size, DWORD *required, void *info)
{
    const char *path = set->devices[data->Reserved - 1].path;
    DWORD needed = offsetof(SP_DEVICE_INTERFACE_DETAIL_DATA_A, DevicePath) + strlen(path) + 1;
    if (required)
        *required = needed;
    if (!detail || size < needed || detail->cbSize != sizeof *detail)
        return 0;
    strcpy(detail->DevicePath, path);
    return 1;
}

BOOL SetupDiDestroyDeviceInfoList(struct device_info_set *set)
{
    free(set);
    return 1;
}

/* hid.dll */

void HidD_GetHidGuid(GUID *guid)
{
    *guid = hid_guid;
}

BOOLEAN HidD_GetAttributes(int handle, HIDD_ATTRIBUTES *attributes)
{
    struct device d;
    if (!device_of(handle, &d) || attributes->Size != sizeof *attributes)
        return 0;
    attributes->VendorID = d.vendor;
    attributes->ProductID = d.product;
    attributes->VersionNumber = 0x0100;
    return 1;
}

/* The preparsed data holds the capabilities: the board's vendor-defined collection has 4-byte
   input and output reports, report ID included; a mouse sends 5-byte input reports only. */
BOOLEAN HidD_GetPreparsedData(int handle, HIDP_CAPS **preparsed)
{
    struct device d;
    HIDP_CAPS *caps;
    if (!device_of(handle, &d))
        return 0;
    caps = calloc(1, sizeof *caps);
    caps->UsagePage = is_board(&d) ? 0xFF00 : 0x01;
    caps->Usage = is_board(&d) ? 0x01 : 0x02;
    caps->InputReportByteLength = is_board(&d) ? BOARD_REPORT_LENGTH : 5;
    caps->OutputReportByteLength = is_board(&d) ? BOARD_REPORT_LENGTH : 0;
    *preparsed = caps;
    return 1;
}

unsigned int HidP_GetCaps(HIDP_CAPS *preparsed, HIDP_CAPS *capabilities)
{
    if (!preparsed)
        return HIDP_STATUS_INVALID_PREPARSED_DATA;
    *capabilities = *preparsed;
    return HIDP_STATUS_SUCCESS;
}

BOOLEAN HidD_FreePreparsedData(HIDP_CAPS *preparsed)
{
    free(preparsed);
    return 1;
}

BOOLEAN HidD_FlushQueue(int handle)
{
    struct device d;
    return device_of(handle, &d) != NULL;
}

/* The board takes report ID 0, then the channel as hundreds and remainder, then the level. */
BOOLEAN HidD_SetOutputReport(int handle, const unsigned char *report_buffer, DWORD length)
{
    struct device d;
    int channel;
    if (!device_of(handle, &d) || !is_board(&d) || length != BOARD_REPORT_LENGTH || report_buffer[0] != 0)
        return 0;
    channel = report_buffer[1] * 100 + report_buffer[2];
    if (channel < 1 || channel > DMX_CHANNELS)
        return 0;
    dmx_levels[channel] = report_buffer[3];
    report("DMX512 channel %d = %d", channel, dmx_levels[channel]);
    return 1;
}

/* user32.dll */

void *RegisterDeviceNotificationA(void *window, const DEV_BROADCAST_DEVICEINTERFACE_A *filter, DWORD flags)
{
    int i;
    if (!window || filter->dbcc_devicetype != 5)
        return NULL;
    for (i = 0; i < MAX_OPEN; i++)
        if (!notifications[i]) {
            notifications[i] = next_notification++;
            report("RegisterDeviceNotification %ld", (long)notifications[i]);
            return (void *)notifications[i];
        }
    return NULL;
}

BOOL UnregisterDeviceNotification(void *notification)
{
    int i;
    for (i = 0; i < MAX_OPEN; i++)
        if (notifications[i] && notifications[i] == (intptr_t)notification) {
            notifications[i] = 0;
            report("UnregisterDeviceNotification %ld", (long)(intptr_t)notification);
            return 1;
        }
    return 0;
}
