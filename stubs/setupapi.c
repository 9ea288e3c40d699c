/* Stand-in for Windows' setupapi.dll, advapi32.dll and devmgr.dll, so that KeIP's SerialPortReader
 * runs under Mono on a machine with no Windows device host. It holds only the functions that
 * SerialPortReader.vb declares. The devices come from the text file named by SETUPAPI_DEVICES, one
 * a line: instance ID|port name|friendly name|device description. Only the Ports class lists them;
 * a device's registry key gives its PortName; DevicePropertiesW opens no window but prints whose
 * properties it would show. Handles are heap blocks, so the three libraries built from this file
 * (see the README) share no state. Last errors go to errno, where Mono reads them. */
#include <errno.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

typedef struct { uint32_t Data1; uint16_t Data2, Data3; uint8_t Data4[8]; } GUID;
typedef struct { uint32_t cbSize; GUID ClassGuid; uint32_t DevInst; void *Reserved; } SP_DEVINFO_DATA;

enum { FIELD_ID, FIELD_PORT, FIELD_FRIENDLY, FIELD_DESC, FIELDS, FIELD_SIZE = 256 };
enum { ERROR_FILE_NOT_FOUND = 2, ERROR_INVALID_DATA = 13, ERROR_INSUFFICIENT_BUFFER = 122,
       ERROR_MORE_DATA = 234, ERROR_NO_MORE_ITEMS = 259, ERROR_NOT_FOUND = 1168,
       ERROR_INVALID_USER_BUFFER = 1784, REG_SZ = 1, SPDRP_DEVICEDESC = 0, SPDRP_FRIENDLYNAME = 12 };
#define INVALID_HANDLE_VALUE ((void *)(intptr_t)-1)

static const GUID PORTS_CLASS = {0x4D36E978, 0xE325, 0x11CE, {0xBF, 0xC1, 0x08, 0x00, 0x2B, 0xE1, 0x03, 0x18}};

typedef struct { char field[FIELDS][FIELD_SIZE]; } Device;
typedef struct { int count; Device devices[]; } DeviceSet;
typedef struct { char portName[FIELD_SIZE]; } DeviceKey;

/* Reads the device file; a missing file gives an empty set. */
static DeviceSet *load_devices(void) {
    DeviceSet *set = calloc(1, sizeof(DeviceSet));
    const char *path = getenv("SETUPAPI_DEVICES");
    FILE *file = path ? fopen(path, "r") : NULL;
    char line[FIELDS * FIELD_SIZE];
    while (file && fgets(line, sizeof line, file)) {
        line[strcspn(line, "\r\n")] = 0;
        if (!line[0]) continue;
        set = realloc(set, sizeof(DeviceSet) + (set->count + 1) * sizeof(Device));
        Device *device = &set->devices[set->count++];
        memset(device, 0, sizeof(Device));
        char *start = line;
        for (int i = 0; i < FIELDS && start; i++) {
            char *bar = strchr(start, '|');
            if (bar) *bar = 0;
            snprintf(device->field[i], FIELD_SIZE, "%s", start);
            start = bar ? bar + 1 : NULL;
        }
    }
    if (file) fclose(file);
    return set;
}

static Device *device_of(DeviceSet *set, SP_DEVINFO_DATA *data) {
    if (!data || data->cbSize != sizeof(SP_DEVINFO_DATA) || data->DevInst >= (uint32_t)set->count) {
        errno = ERROR_INVALID_USER_BUFFER;
        return NULL;
    }
    return &set->devices[data->DevInst];
}

/* Writes ASCII text as UTF-16 with its terminator into a buffer of capacity code units, and returns
 * the units it needs; nothing is written when they do not fit. */
static uint32_t to_utf16(const char *text, uint16_t *buffer, uint32_t capacity) {
    uint32_t needed = strlen(text) + 1;
    for (uint32_t i = 0; needed <= capacity && i < needed; i++) buffer[i] = (unsigned char)text[i];
    return needed;
}

/* Compares a UTF-16 string with an ASCII one. */
static int utf16_equals(const uint16_t *wide, const char *ascii) {
    while (*ascii && *wide == (unsigned char)*ascii) { wide++; ascii++; }
    return *wide == 0 && *ascii == 0;
}

void *SetupDiGetClassDevs(const GUID *classGuid, const uint16_t *enumerator, void *hwndParent, uint32_t flags) {
    DeviceSet *set = load_devices();
    if (!classGuid || memcmp(classGuid, &PORTS_CLASS, sizeof(GUID)) != 0) set->count = 0;
    return set;
}

int SetupDiEnumDeviceInfo(DeviceSet *set, uint32_t memberIndex, SP_DEVINFO_DATA *data) {
    if (!data || data->cbSize != sizeof(SP_DEVINFO_DATA)) { errno = ERROR_INVALID_USER_BUFFER; return 0; }
    if (memberIndex >= (uint32_t)set->count) { errno = ERROR_NO_MORE_ITEMS; return 0; }
    data->ClassGuid = PORTS_CLASS;
    data->DevInst = memberIndex;
    return 1;
}

int SetupDiGetDeviceRegistryProperty(DeviceSet *set, SP_DEVINFO_DATA *data, uint32_t property, uint32_t *regDataType,
                                     uint8_t *buffer, uint32_t bufferSize, uint32_t *requiredSize) {
    Device *device = device_of(set, data);
    if (!device) return 0;
    const char *value = property == SPDRP_FRIENDLYNAME ? device->field[FIELD_FRIENDLY]
                      : property == SPDRP_DEVICEDESC ? device->field[FIELD_DESC] : "";
    if (!value[0]) { errno = ERROR_INVALID_DATA; return 0; }
    uint32_t bytes = 2 * to_utf16(value, (uint16_t *)buffer, bufferSize / 2);
    if (requiredSize) *requiredSize = bytes;
    if (regDataType) *regDataType = REG_SZ;
    if (bytes > bufferSize) { errno = ERROR_INSUFFICIENT_BUFFER; return 0; }
    return 1;
}

int SetupDiGetDeviceInstanceId(DeviceSet *set, SP_DEVINFO_DATA *data, uint16_t *buffer, uint32_t bufferSize, uint32_t *requiredSize) {
    Device *device = device_of(set, data);
    if (!device) return 0;
    if (!device->field[FIELD_ID][0]) { errno = ERROR_INVALID_DATA; return 0; }
    uint32_t units = to_utf16(device->field[FIELD_ID], buffer, bufferSize);
    if (requiredSize) *requiredSize = units;
    if (units > bufferSize) { errno = ERROR_INSUFFICIENT_BUFFER; return 0; }
    return 1;
}

void *SetupDiOpenDevRegKey(DeviceSet *set, SP_DEVINFO_DATA *data, uint32_t scope, uint32_t hwProfile, uint32_t keyType, uint32_t samDesired) {
    Device *device = device_of(set, data);
    if (!device) return INVALID_HANDLE_VALUE;
    DeviceKey *key = malloc(sizeof(DeviceKey));
    memcpy(key->portName, device->field[FIELD_PORT], FIELD_SIZE);
    return key;
}

int SetupDiDestroyDeviceInfoList(DeviceSet *set) {
    free(set);
    return 1;
}

int RegQueryValueEx(DeviceKey *key, const uint16_t *valueName, void *reserved, uint32_t *type, uint8_t *data, uint32_t *dataSize) {
    if (!valueName || !utf16_equals(valueName, "PortName") || !key->portName[0]) return ERROR_FILE_NOT_FOUND;
    uint32_t capacity = data && dataSize ? *dataSize / 2 : 0;
    uint32_t bytes = 2 * to_utf16(key->portName, (uint16_t *)data, capacity);
    if (type) *type = REG_SZ;
    if (dataSize) *dataSize = bytes;
    return bytes > 2 * capacity && data ? ERROR_MORE_DATA : 0;
}

int RegCloseKey(DeviceKey *key) {
    free(key);
    return 0;
}

int DevicePropertiesW(void *hwndParent, const uint16_t *machineName, const uint16_t *deviceId, int showDeviceManager) {
    DeviceSet *set = load_devices();
    int shown = 0;
    for (int i = 0; i < set->count && !shown; i++) {
        Device *device = &set->devices[i];
        if (device->field[FIELD_ID][0] && deviceId && utf16_equals(deviceId, device->field[FIELD_ID])) {
            printf("Device properties of %s: %s\n", device->field[FIELD_ID], device->field[FIELD_PORT]);
            fflush(stdout);
            shown = 1;
        }
    }
    free(set);
    if (!shown) errno = ERROR_NOT_FOUND;
    return shown;
}
