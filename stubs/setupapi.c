/* Stand-in for the calls the program makes into Windows' setupapi.dll, not Windows: there is no
 * real device here; the devices are the "device" records of win32.state, and a state change is
 * written back to them. Built by stubs/run into libsetupapi.so, which Mono opens for
 * "setupapi.dll". */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include "win32.h"

#define ERROR_INVALID_DATA 13
#define ERROR_INVALID_PARAMETER 87
#define ERROR_INSUFFICIENT_BUFFER 122
#define ERROR_NO_MORE_ITEMS 259
#define ERROR_INVALID_USER_BUFFER 1784
#define DIF_PROPERTYCHANGE 0x12
#define DICS_ENABLE 1
#define DICS_DISABLE 2
#define SPDRP_HARDWAREID 0x1
#define SPDRP_FRIENDLYNAME 0xC
#define REG_SZ 1
#define REG_MULTI_SZ 7

typedef struct {
    unsigned int Data1;
    unsigned short Data2, Data3;
    unsigned char Data4[8];
} GUID;

typedef struct {
    DWORD cbSize;
    GUID ClassGuid;
    DWORD DevInst;
    uintptr_t Reserved;
} SP_DEVINFO_DATA;

typedef struct {
    DWORD cbSize;
    DWORD InstallFunction;
} SP_CLASSINSTALL_HEADER;

typedef struct {
    SP_CLASSINSTALL_HEADER ClassInstallHeader;
    DWORD StateChange;
    DWORD Scope;
    DWORD HwProfile;
} SP_PROPCHANGE_PARAMS;

/* A device information set: the ordinals, among the "device" records, of its members, and the
 * class install parameters kept for each. */
typedef struct {
    GUID guid;
    int count;
    struct member {
        int device;
        int has_params;
        SP_PROPCHANGE_PARAMS params;
    } *members;
} device_set;

/* The record of the device with this ordinal among the "device" records, or NULL. */
static record *find_device(state *s, int device)
{
    for (int i = 0; i < s->count; i++) {
        record *r = &s->records[i];
        if (!r->text && r->count >= 5 && strcmp(r->field[0], "device") == 0 && device-- == 0)
            return r;
    }
    return NULL;
}

void *SetupDiGetClassDevsW(const GUID *ClassGuid, const char *Enumerator, void *hwndParent, DWORD Flags)
{
    char text[39];
    state s;
    device_set *set = calloc(1, sizeof(device_set));
    (void)Enumerator; (void)hwndParent; (void)Flags;
    set->guid = *ClassGuid;
    snprintf(text, sizeof(text), "{%08X-%04X-%04X-%02X%02X-%02X%02X%02X%02X%02X%02X}",
             ClassGuid->Data1, ClassGuid->Data2, ClassGuid->Data3, ClassGuid->Data4[0],
             ClassGuid->Data4[1], ClassGuid->Data4[2], ClassGuid->Data4[3], ClassGuid->Data4[4],
             ClassGuid->Data4[5], ClassGuid->Data4[6], ClassGuid->Data4[7]);
    state_load(&s);
    for (int device = 0; ; device++) {
        record *r = find_device(&s, device);
        if (!r)
            break;
        if (strcasecmp(r->field[1], text) != 0)
            continue;
        set->members = realloc(set->members, (set->count + 1) * sizeof(struct member));
        memset(&set->members[set->count], 0, sizeof(struct member));
        set->members[set->count++].device = device;
    }
    state_free(&s);
    errno = 0;
    return set;
}

BOOL SetupDiEnumDeviceInfo(device_set *set, DWORD MemberIndex, SP_DEVINFO_DATA *DeviceInfoData)
{
    if (DeviceInfoData->cbSize != sizeof(SP_DEVINFO_DATA))
        return fail(ERROR_INVALID_USER_BUFFER);
    if (MemberIndex >= (DWORD)set->count)
        return fail(ERROR_NO_MORE_ITEMS);
    DeviceInfoData->ClassGuid = set->guid;
    DeviceInfoData->DevInst = set->members[MemberIndex].device;
    DeviceInfoData->Reserved = 0;
    errno = 0;
    return 1;
}

/* The member of the set that DeviceInfoData stands for, or NULL. */
static struct member *find_member(device_set *set, const SP_DEVINFO_DATA *DeviceInfoData)
{
    for (int i = 0; i < set->count; i++)
        if (set->members[i].device == (int)DeviceInfoData->DevInst)
            return &set->members[i];
    return NULL;
}

/* Sizes are in bytes of the UTF-8 text, the form in which Mono hands the buffer over. */
BOOL SetupDiGetDeviceRegistryPropertyW(device_set *set, SP_DEVINFO_DATA *DeviceInfoData, DWORD Property,
                                       DWORD *PropertyRegDataType, char *PropertyBuffer,
                                       DWORD PropertyBufferSize, DWORD *RequiredSize)
{
    state s;
    record *r;
    const char *value;
    DWORD size, type;
    struct member *m = find_member(set, DeviceInfoData);
    if (!m)
        return fail(ERROR_INVALID_PARAMETER);
    if (Property != SPDRP_FRIENDLYNAME && Property != SPDRP_HARDWAREID)
        return fail(ERROR_INVALID_DATA);
    state_load(&s);
    r = find_device(&s, m->device);
    if (!r) {
        state_free(&s);
        return fail(ERROR_INVALID_DATA);
    }
    value = r->field[Property == SPDRP_FRIENDLYNAME ? 2 : 3];
    type = Property == SPDRP_FRIENDLYNAME ? REG_SZ : REG_MULTI_SZ;
    /* A hardware ID list ends with a second null. */
    size = strlen(value) + (type == REG_MULTI_SZ ? 2 : 1);
    if (RequiredSize)
        *RequiredSize = size;
    if (PropertyRegDataType)
        *PropertyRegDataType = type;
    if (PropertyBufferSize < size) {
        state_free(&s);
        return fail(ERROR_INSUFFICIENT_BUFFER);
    }
    memset(PropertyBuffer, 0, size);
    memcpy(PropertyBuffer, value, strlen(value));
    state_free(&s);
    errno = 0;
    return 1;
}

BOOL SetupDiSetClassInstallParamsW(device_set *set, SP_DEVINFO_DATA *DeviceInfoData,
                                   SP_CLASSINSTALL_HEADER *ClassInstallParams, DWORD ClassInstallParamsSize)
{
    struct member *m = find_member(set, DeviceInfoData);
    if (ClassInstallParams->cbSize != sizeof(SP_CLASSINSTALL_HEADER) ||
        ClassInstallParamsSize != sizeof(SP_PROPCHANGE_PARAMS))
        return fail(ERROR_INVALID_USER_BUFFER);
    if (!m || ClassInstallParams->InstallFunction != DIF_PROPERTYCHANGE)
        return fail(ERROR_INVALID_PARAMETER);
    m->params = *(SP_PROPCHANGE_PARAMS *)ClassInstallParams;
    m->has_params = 1;
    errno = 0;
    return 1;
}

BOOL SetupDiChangeState(device_set *set, SP_DEVINFO_DATA *DeviceInfoData)
{
    state s;
    record *r;
    struct member *m = find_member(set, DeviceInfoData);
    if (!m || !m->has_params)
        return fail(ERROR_INVALID_PARAMETER);
    state_load(&s);
    r = find_device(&s, m->device);
    if (r && m->params.StateChange == DICS_ENABLE)
        state_set_field(r, 4, "enabled");
    else if (r && m->params.StateChange == DICS_DISABLE)
        state_set_field(r, 4, "disabled");
    if (!r || !state_save(&s)) {
        state_free(&s);
        return fail(ERROR_INVALID_DATA);
    }
    state_free(&s);
    errno = 0;
    return 1;
}

BOOL SetupDiDestroyDeviceInfoList(device_set *set)
{
    free(set->members);
    free(set);
    errno = 0;
    return 1;
}
