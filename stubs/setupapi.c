/* Stand-in for the Windows device-set functions (setupapi) that Library.Device.DeviceInfo calls,
 * for Mono on Linux, which loads this file built as libsetupapi.so for "setupapi.dll". Not the
 * Windows library, and no devices are probed: they come from the text file named by the
 * environment variable SETUPAPI_DEVICES, one device a line,
 *     class name|class GUID|friendly name|description
 * where either name may be empty. Every listed device counts as present. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <stdint.h>

typedef unsigned int DWORD;
typedef struct { DWORD Data1; unsigned short Data2, Data3; unsigned char Data4[8]; } GUID;
typedef struct { DWORD cbSize; GUID ClassGuid; DWORD DevInst; uintptr_t Reserved; } SP_DEVINFO_DATA;
typedef struct { char ClassName[256]; GUID ClassGuid; char Name[2][1000]; } DEVICE;

#define SPDRP_DEVICEDESC 0x00
#define SPDRP_FRIENDLYNAME 0x0C
#define INVALID_HANDLE_VALUE ((intptr_t)-1)
#define MAX_SETS 64

/* An open device set is a slot here; its handle is the slot's number plus one. */
static struct { DEVICE *Devices; DWORD Count; } Sets[MAX_SETS];

/* Reads the device file into *devices; returns the number of devices, or -1 when it can't be read. */
static int ReadDevices(DEVICE **devices)
{
    const char *path = getenv("SETUPAPI_DEVICES");
    FILE *file = path ? fopen(path, "r") : NULL;
    char line[2600];
    int count = 0;
    *devices = NULL;
    if (!file)
        return -1;
    while (fgets(line, sizeof line, file)) {
        char *rest = line, *fields[4];
        int n;
        DEVICE *device;
        line[strcspn(line, "\r\n")] = 0;
        for (n = 0; n < 4 && rest; n++)
            fields[n] = strsep(&rest, "|");
        if (n < 4)
            continue;
        *devices = realloc(*devices, (count + 1) * sizeof(DEVICE));
        device = &(*devices)[count];
        memset(device, 0, sizeof(DEVICE));
        if (sscanf(fields[1] + (fields[1][0] == '{'),
                   "%8x-%4hx-%4hx-%2hhx%2hhx-%2hhx%2hhx%2hhx%2hhx%2hhx%2hhx",
                   &device->ClassGuid.Data1, &device->ClassGuid.Data2, &device->ClassGuid.Data3,
                   &device->ClassGuid.Data4[0], &device->ClassGuid.Data4[1], &device->ClassGuid.Data4[2],
                   &device->ClassGuid.Data4[3], &device->ClassGuid.Data4[4], &device->ClassGuid.Data4[5],
                   &device->ClassGuid.Data4[6], &device->ClassGuid.Data4[7]) != 11)
            continue;
        snprintf(device->ClassName, sizeof device->ClassName, "%s", fields[0]);
        snprintf(device->Name[0], sizeof device->Name[0], "%s", fields[2]);
        snprintf(device->Name[1], sizeof device->Name[1], "%s", fields[3]);
        count++;
    }
    fclose(file);
    return count;
}

/* The GUIDs of the class named ClassName, each once. FALSE with the required count in
 * *RequiredSize when ClassGuidList holds fewer than that; an unknown class gives a count of 0. */
int SetupDiClassGuidsFromNameA(const char *ClassName, GUID *ClassGuidList, DWORD ClassGuidListSize,
                               DWORD *RequiredSize)
{
    DEVICE *devices;
    int count = ReadDevices(&devices), i, j;
    DWORD found = 0;
    for (i = 0; i < count; i++) {
        if (strcasecmp(devices[i].ClassName, ClassName) != 0)
            continue;
        for (j = 0; j < i; j++)
            if (strcasecmp(devices[j].ClassName, ClassName) == 0
                && memcmp(&devices[j].ClassGuid, &devices[i].ClassGuid, sizeof(GUID)) == 0)
                break;
        if (j < i)
            continue;
        if (found < ClassGuidListSize)
            ClassGuidList[found] = devices[i].ClassGuid;
        found++;
    }
    free(devices);
    *RequiredSize = found;
    return found <= ClassGuidListSize;
}

/* Opens the set of the devices of class *ClassGuid. */
intptr_t SetupDiGetClassDevsA(const GUID *ClassGuid, const char *Enumerator, void *hwndParent, DWORD Flags)
{
    DEVICE *devices;
    int count = ReadDevices(&devices), i, slot;
    for (slot = 0; slot < MAX_SETS && Sets[slot].Devices; slot++)
        ;
    if (count < 0 || slot == MAX_SETS) {
        free(devices);
        return INVALID_HANDLE_VALUE;
    }
    Sets[slot].Devices = malloc(sizeof(DEVICE) * (count + 1));
    Sets[slot].Count = 0;
    for (i = 0; i < count; i++)
        if (memcmp(&devices[i].ClassGuid, ClassGuid, sizeof(GUID)) == 0)
            Sets[slot].Devices[Sets[slot].Count++] = devices[i];
    free(devices);
    return slot + 1;
}

static int ValidSet(intptr_t DeviceInfoSet)
{
    return DeviceInfoSet > 0 && DeviceInfoSet <= MAX_SETS && Sets[DeviceInfoSet - 1].Devices;
}

/* Fills DeviceInfoData for the device at MemberIndex; fails past the last device of the set, and
 * when DeviceInfoData's cbSize is not this process's size of the structure. */
int SetupDiEnumDeviceInfo(intptr_t DeviceInfoSet, DWORD MemberIndex, SP_DEVINFO_DATA *DeviceInfoData)
{
    if (!ValidSet(DeviceInfoSet) || MemberIndex >= Sets[DeviceInfoSet - 1].Count
        || DeviceInfoData->cbSize != sizeof(SP_DEVINFO_DATA))
        return 0;
    DeviceInfoData->ClassGuid = Sets[DeviceInfoSet - 1].Devices[MemberIndex].ClassGuid;
    DeviceInfoData->DevInst = MemberIndex;
    return 1;
}

/* Writes the device's friendly name or description into PropertyBuffer; fails when it is empty
 * or does not fit. */
int SetupDiGetDeviceRegistryPropertyA(intptr_t DeviceInfoSet, SP_DEVINFO_DATA *DeviceInfoData, DWORD Property,
                                      DWORD *PropertyRegDataType, char *PropertyBuffer,
                                      DWORD PropertyBufferSize, DWORD *RequiredSize)
{
    const char *name;
    if (!ValidSet(DeviceInfoSet) || DeviceInfoData->DevInst >= Sets[DeviceInfoSet - 1].Count
        || (Property != SPDRP_FRIENDLYNAME && Property != SPDRP_DEVICEDESC))
        return 0;
    name = Sets[DeviceInfoSet - 1].Devices[DeviceInfoData->DevInst].Name[Property == SPDRP_DEVICEDESC];
    if (!name[0])
        return 0;
    if (PropertyRegDataType)
        *PropertyRegDataType = 1; /* REG_SZ */
    if (RequiredSize)
        *RequiredSize = strlen(name) + 1;
    if (strlen(name) + 1 > PropertyBufferSize)
        return 0;
    strcpy(PropertyBuffer, name);
    return 1;
}

int SetupDiDestroyDeviceInfoList(intptr_t DeviceInfoSet)
{
    if (!ValidSet(DeviceInfoSet))
        return 0;
    free(Sets[DeviceInfoSet - 1].Devices);
    Sets[DeviceInfoSet - 1].Devices = NULL;
    return 1;
}
