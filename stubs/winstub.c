/*
 * Stand-in for Windows and the SAA adapter, for runs on Mono (not the real thing).
 *
 * Mono loads this library in place of kernel32, hid, setupapi and user32 through the dllmap in
 * CALTERIXPMBus.dll.config. It exports only the entry points the library calls, plus a few
 * controls for tests (stub_plug, stub_bus_speed, stub_pec).
 *
 * It presents three HIDs: two SAA adapters (vendor 0x451, product 0x5F00) and one HID of another
 * vendor. Each adapter answers the 65-byte output reports written to it with an input report made
 * from its own state, and has a plain simulated SMBus segment behind it: one target at 7-bit
 * address 0x40 that keeps, for each command code, the bytes last written after it.
 *
 * Unplugging or replugging an adapter posts WM_DEVICECHANGE, with a DEV_BROADCAST_DEVICEINTERFACE,
 * to every window registered for the HID class, as the X11 ClientMessage Mono's Windows Forms
 * takes for a posted message.
 */
#include <errno.h>
#include <pthread.h>
#include <stdint.h>
#include <string.h>
#include <sys/mman.h>
#include <X11/Xlib.h>

#define EXPORT __attribute__((visibility("default")))  /* built with -fvisibility=hidden */

typedef int32_t BOOL;
typedef uint16_t WCHAR;
typedef struct { uint32_t d1; uint16_t d2, d3; uint8_t d4[8]; } GUID;

static const GUID hid_guid = {0x4D1E55B2, 0xF16F, 0x11CF, {0x88, 0xCB, 0x00, 0x11, 0x11, 0x00, 0x00, 0x30}};

enum { INVALID_HANDLE = -1, ERROR_FILE_NOT_FOUND = 2, ERROR_INVALID_HANDLE = 6,
       ERROR_INSUFFICIENT_BUFFER = 122, ERROR_NO_MORE_ITEMS = 259, ERROR_IO_PENDING = 997,
       WAIT_OBJECT_0 = 0, WAIT_TIMEOUT = 0x102, GENERIC_WRITE = 0x40000000, FILE_FLAG_OVERLAPPED = 0x40000000,
       WM_DEVICECHANGE = 0x219, DBT_DEVICEARRIVAL = 0x8000, DBT_DEVICEREMOVECOMPLETE = 0x8004,
       REPORT = 65, TARGET = 0x40, EEPROM_SIZE = 8192 };

/* The SMBus target: the bytes last written after each command code. */
typedef struct {
    uint8_t data[256][200];
    int len[256];
    uint8_t selected;               /* the command a sendByte selected, for receiveByte */
} Target;

/* An adapter's own settings, lost when it is unplugged. */
typedef struct {
    uint8_t speed, pec, lines, write_protect, reset_low, gpio, pullups[3];
} Settings;

typedef struct {
    const char *path;
    uint16_t vendor, product;
    int present, generation, has_reply;
    uint8_t reply[REPORT];
    Settings settings;
    Target target;
    uint8_t eeprom[EEPROM_SIZE];
} Device;

static Device devices[] = {
    {"\\\\?\\hid#vid_0451&pid_5f00#7&1a2b3c4d&0&0000#{4d1e55b2-f16f-11cf-88cb-001111000030}", 0x451, 0x5F00, 1},
    {"\\\\?\\hid#vid_046d&pid_c077#7&2b3c4d5e&0&0000#{4d1e55b2-f16f-11cf-88cb-001111000030}", 0x46D, 0xC077, 1},
    {"\\\\?\\hid#vid_0451&pid_5f00#7&3c4d5e6f&0&0000#{4d1e55b2-f16f-11cf-88cb-001111000030}", 0x451, 0x5F00, 1},
};
#define NUM_DEVICES (int)(sizeof devices / sizeof devices[0])

/* Handles are small integers: index + 1 into this table. */
enum { FREE, FILE_HANDLE, EVENT_HANDLE, DEVICE_SET };
typedef struct { int kind, device, generation, access, signalled; int members[NUM_DEVICES], count; } Object;
static Object objects[256];

typedef struct { void *window; GUID guid; int used; } Registration;
static Registration registrations[16];

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;

static int new_object(int kind)
{
    for (int i = 0; i < 256; i++)
        if (objects[i].kind == FREE) {
            memset(&objects[i], 0, sizeof objects[i]);
            objects[i].kind = kind;
            return i + 1;
        }
    return INVALID_HANDLE;
}

static Object *object(intptr_t handle, int kind)
{
    if (handle < 1 || handle > 256 || objects[handle - 1].kind != kind) return NULL;
    return &objects[handle - 1];
}

/* The device behind a file handle, while it is still the device that handle was opened on. */
static Device *device_of(int handle, int *access)
{
    Object *o = object(handle, FILE_HANDLE);
    if (!o || !devices[o->device].present || devices[o->device].generation != o->generation) return NULL;
    if (access) *access = o->access;
    return &devices[o->device];
}

static int wide_equal(const WCHAR *w, const char *s)
{
    for (; *s; w++, s++) {
        WCHAR a = *w, b = (unsigned char)*s;
        if (a >= 'A' && a <= 'Z') a += 32;
        if (b >= 'A' && b <= 'Z') b += 32;
        if (a != b) return 0;
    }
    return *w == 0;
}

static void reset_settings(Settings *s)
{
    memset(s, 0, sizeof *s);
    s->lines = 0x1F;                /* control lines idle high */
    s->pullups[0] = s->pullups[1] = s->pullups[2] = 1;
}

/* ---------------------------------------------------------------- the adapter */

static void store(Target *t, uint8_t command, int offset, const uint8_t *data, int n)
{
    memcpy(t->data[command] + offset, data, n);
    t->len[command] = offset + n;
}

/* Runs one request (q[0] is the command code) and fills the reply r. */
static void answer(Device *d, const uint8_t *q, uint8_t *r)
{
    Target *t = &d->target;
    Settings *s = &d->settings;
    uint8_t code = q[0];
    int nack = code >= 0x14 && code <= 0x1D ? 2 : 1;   /* i2c requests report an address error */
    r[0] = code | 0x80;
    switch (code) {
    case 0x00:                                  /* version: major, minor, build */
        r[1] = 2; r[2] = 3; r[3] = 1;
        return;
    case 0x01:                                  /* sendByte */
        if (q[1] != TARGET * 2) break;
        t->selected = q[2];
        return;
    case 0x02:                                  /* receiveByte */
        if (q[1] != TARGET * 2 + 1) break;
        r[2] = t->data[t->selected][0];
        return;
    case 0x03:                                  /* writeByte */
    case 0x04:                                  /* writeWord, low byte first */
        if (q[1] != TARGET * 2) break;
        store(t, q[2], 0, q + 3, code == 0x03 ? 1 : 2);
        return;
    case 0x05:                                  /* readByte */
    case 0x06:                                  /* readWord */
        if (q[1] != TARGET * 2 || q[3] != TARGET * 2 + 1) break;
        memcpy(r + 2, t->data[q[2]], 2);
        return;
    case 0x07:                                  /* processCall: write a word, read it back */
        if (q[1] != TARGET * 2 || q[5] != TARGET * 2 + 1) break;
        store(t, q[2], 0, q + 3, 2);
        memcpy(r + 2, t->data[q[2]], 2);
        return;
    case 0x08:                                  /* blockWrite: count, data */
        if (q[1] != TARGET * 2 || q[3] > 32) break;
        store(t, q[2], 0, q + 4, q[3]);
        return;
    case 0x09:                                  /* blockRead */
        if (q[1] != TARGET * 2 || q[3] != TARGET * 2 + 1) break;
        r[2] = t->len[q[2]];
        memcpy(r + 3, t->data[q[2]], t->len[q[2]] > 61 ? 61 : t->len[q[2]]);
        return;
    case 0x0A:                                  /* blockReadProcessCall: count, read address, data */
        if (q[1] != TARGET * 2 || q[4] != TARGET * 2 + 1 || q[3] > 32) break;
        store(t, q[2], 0, q + 5, q[3]);
        r[2] = t->len[q[2]];
        memcpy(r + 3, t->data[q[2]], t->len[q[2]]);
        return;
    case 0x0B: {                                /* groupCommand: {address, data count, command, data} until address 0 */
        int i = 1;
        while (i + 2 < 64 && q[i] != 0) {
            if (q[i] != TARGET * 2 || i + 3 + q[i + 1] > 64) { r[1] = nack; return; }
            store(t, q[i + 2], 0, q + i + 3, q[i + 1]);
            i += 3 + q[i + 1];
        }
        return;
    }
    case 0x0C: s->lines = q[1] & 0x1F; return;  /* setControl: lines 1 to 5 */
    case 0x0D: s->reset_low = q[1] == 0; return;
    case 0x0E: s->write_protect = q[1] != 0; return;
    case 0x0F:                                  /* pollPmbusSignalLines */
        r[1] = s->lines | 0x20 /* SMBALERT# idle high */ | (s->write_protect ? 0x80 : 0);
        r[3] = s->reset_low ? 0x40 : 0;
        return;
    case 0x11: s->pec = q[1] != 0; return;
    case 0x12: {                                /* blockWrite96: segment 1 to 4 at 48-byte steps */
        if (q[1] != TARGET * 2 || q[3] < 1 || q[3] > 4) break;
        store(t, q[2], (q[3] - 1) * 48, q + 4, 50);
        return;
    }
    case 0x13:                                  /* blockRead96: command, read address, segment 1 or 2 */
        if (q[1] != TARGET * 2 || q[3] != TARGET * 2 + 1 || q[4] < 1 || q[4] > 2) break;
        r[2] = q[4];
        memcpy(r + 3, t->data[q[2]] + (q[4] - 1) * 48, 48);
        return;
    case 0x14:                                  /* i2cWrite: count, data */
        if (q[1] != TARGET * 2 || q[3] > 60) break;
        store(t, q[2], 0, q + 4, q[3]);
        return;
    case 0x15:                                  /* i2cRead: read address, count */
        if (q[1] != TARGET * 2 || q[3] != TARGET * 2 + 1 || q[4] > 62) break;
        memcpy(r + 2, t->data[q[2]], q[4]);
        return;
    case 0x16:                                  /* gpioReadWrite: bits outside the read mask are driven */
        s->gpio = (s->gpio & q[1]) | (q[2] & ~q[1]);
        r[2] = s->gpio;
        return;
    case 0x17: return;                          /* ezScale */
    case 0x18:                                  /* eepromBlockWrite: address high, low, count, data */
    case 0x19: {                                /* eepromBlockRead */
        int address = q[1] << 8 | q[2];
        if (q[3] < 1 || q[3] > 32 || address + q[3] > EEPROM_SIZE) { r[1] = 1; return; }
        if (code == 0x18) memcpy(d->eeprom + address, q + 4, q[3]);
        else memcpy(r + 2, d->eeprom + address, q[3]);
        return;
    }
    case 0x1A:                                  /* setPullUps: each 0 to 3 */
        if (q[1] > 3 || q[2] > 3 || q[3] > 3) { r[1] = 1; return; }
        memcpy(s->pullups, q + 1, 3);
        return;
    case 0x1B: s->speed = q[1] != 0; return;
    case 0x1C:                                  /* i2cWriteGeneric: count, write address, command, data */
        if (q[1] < 2 || q[1] > 62 || q[2] != TARGET * 2) break;
        store(t, q[3], 0, q + 4, q[1] - 2);
        return;
    case 0x1D:                                  /* i2cReadGeneric: count, [write address, command], byte 62 read address, 63 count */
        if (q[62] != TARGET * 2 + 1 || q[63] > 62 || (q[1] > 0 && q[2] != TARGET * 2)) break;
        if (q[1] >= 2) t->selected = q[3];
        memcpy(r + 2, t->data[t->selected], q[63]);
        return;
    case 0x7F: return;                          /* runTestProgram */
    }
    r[1] = nack;
}

/* ---------------------------------------------------------------- kernel32 */

EXPORT int CreateFileW(const WCHAR *name, int access, int share, void *security, int disposition, int flags, int template_file)
{
    pthread_mutex_lock(&lock);
    int handle = INVALID_HANDLE;
    for (int i = 0; name && i < NUM_DEVICES; i++)
        if (devices[i].present && wide_equal(name, devices[i].path) && (handle = new_object(FILE_HANDLE)) != INVALID_HANDLE) {
            objects[handle - 1].device = i;
            objects[handle - 1].generation = devices[i].generation;
            objects[handle - 1].access = access;
            break;
        }
    pthread_mutex_unlock(&lock);
    if (handle == INVALID_HANDLE) errno = ERROR_FILE_NOT_FOUND;
    return handle;
}

EXPORT BOOL CloseHandle(int handle)
{
    pthread_mutex_lock(&lock);
    Object *o = object(handle, FILE_HANDLE);
    if (!o) o = object(handle, EVENT_HANDLE);
    if (o) o->kind = FREE;
    pthread_mutex_unlock(&lock);
    return o != NULL;
}

EXPORT int CreateEventW(void *security, BOOL manual_reset, BOOL initial_state, const WCHAR *name)
{
    pthread_mutex_lock(&lock);
    int handle = new_object(EVENT_HANDLE);
    if (handle != INVALID_HANDLE) objects[handle - 1].signalled = initial_state;
    pthread_mutex_unlock(&lock);
    return handle == INVALID_HANDLE ? 0 : handle;
}

/* A write of an output report makes the adapter's reply, which the next read returns. */
EXPORT BOOL WriteFile(int handle, const uint8_t *buffer, int length, int *written, void *overlapped)
{
    pthread_mutex_lock(&lock);
    int access = 0;
    Device *d = device_of(handle, &access);
    BOOL ok = d && (access & GENERIC_WRITE) && length == REPORT;
    if (ok) {
        memset(d->reply, 0, REPORT);
        if (d->vendor == 0x451) answer(d, buffer + 1, d->reply + 1);
        d->has_reply = 1;
        *written = length;
    }
    pthread_mutex_unlock(&lock);
    if (!ok) errno = ERROR_INVALID_HANDLE;
    return ok;
}

typedef struct { uintptr_t internal, internal_high; uint32_t offset, offset_high; intptr_t event; } OVERLAPPED;

/* Completes at once when a reply is waiting; otherwise the read stays pending and never ends. */
EXPORT BOOL ReadFile(int handle, uint8_t *buffer, int length, int *read, OVERLAPPED *overlapped)
{
    pthread_mutex_lock(&lock);
    Device *d = device_of(handle, NULL);
    int result = !d ? ERROR_INVALID_HANDLE : !d->has_reply ? ERROR_IO_PENDING : 0;
    if (result == 0) {
        int n = length < REPORT ? length : REPORT;
        memcpy(buffer, d->reply, n);
        d->has_reply = 0;
        *read = n;
        overlapped->internal_high = n;
        Object *event = object(overlapped->event, EVENT_HANDLE);
        if (event) event->signalled = 1;
    }
    pthread_mutex_unlock(&lock);
    errno = result;
    return result == 0;
}

/* Nothing completes later here, so an unsignalled event times out at once. */
EXPORT int WaitForSingleObject(int handle, int milliseconds)
{
    pthread_mutex_lock(&lock);
    Object *event = object(handle, EVENT_HANDLE);
    int result = event && event->signalled ? WAIT_OBJECT_0 : WAIT_TIMEOUT;
    if (event) event->signalled = 0;
    pthread_mutex_unlock(&lock);
    return result;
}

EXPORT BOOL CancelIo(int handle)
{
    pthread_mutex_lock(&lock);
    BOOL ok = device_of(handle, NULL) != NULL;
    pthread_mutex_unlock(&lock);
    return ok;
}

/* ---------------------------------------------------------------- hid */

EXPORT void HidD_GetHidGuid(GUID *guid) { *guid = hid_guid; }

typedef struct { uint32_t size; uint16_t vendor, product, version; } HIDD_ATTRIBUTES;

EXPORT BOOL HidD_GetAttributes(int handle, HIDD_ATTRIBUTES *attributes)
{
    pthread_mutex_lock(&lock);
    Device *d = device_of(handle, NULL);
    if (d) {
        attributes->vendor = d->vendor;
        attributes->product = d->product;
        attributes->version = 0x100;
    }
    pthread_mutex_unlock(&lock);
    return d != NULL;
}

/* The preparsed data is the device's index + 1. */
EXPORT BOOL HidD_GetPreparsedData(int handle, intptr_t *preparsed)
{
    pthread_mutex_lock(&lock);
    Device *d = device_of(handle, NULL);
    if (d) *preparsed = d - devices + 1;
    pthread_mutex_unlock(&lock);
    return d != NULL;
}

typedef struct { uint16_t usage, usage_page, input_length, output_length, feature_length, rest[27]; } HIDP_CAPS;

EXPORT int HidP_GetCaps(intptr_t preparsed, HIDP_CAPS *caps)
{
    if (preparsed < 1 || preparsed > NUM_DEVICES) return 0xC0110001;
    memset(caps, 0, sizeof *caps);
    int adapter = devices[preparsed - 1].vendor == 0x451;
    caps->usage_page = adapter ? 0xFF00 : 0x01;
    caps->usage = adapter ? 0x01 : 0x02;
    caps->input_length = caps->output_length = REPORT;
    return 0x110000;
}

EXPORT BOOL HidD_FreePreparsedData(intptr_t preparsed) { return preparsed >= 1 && preparsed <= NUM_DEVICES; }

EXPORT BOOL HidD_FlushQueue(int handle)
{
    pthread_mutex_lock(&lock);
    Device *d = device_of(handle, NULL);
    if (d) d->has_reply = 0;
    pthread_mutex_unlock(&lock);
    return d != NULL;
}

EXPORT BOOL HidD_SetNumInputBuffers(int handle, int count)
{
    pthread_mutex_lock(&lock);
    BOOL ok = device_of(handle, NULL) != NULL && count >= 2;
    pthread_mutex_unlock(&lock);
    return ok;
}

/* ---------------------------------------------------------------- setupapi */

EXPORT intptr_t SetupDiGetClassDevsW(const GUID *guid, const WCHAR *enumerator, void *parent, int flags)
{
    pthread_mutex_lock(&lock);
    int handle = new_object(DEVICE_SET);
    if (handle != INVALID_HANDLE && memcmp(guid, &hid_guid, sizeof hid_guid) == 0)
        for (int i = 0; i < NUM_DEVICES; i++)
            if (devices[i].present) objects[handle - 1].members[objects[handle - 1].count++] = i;
    pthread_mutex_unlock(&lock);
    return handle;
}

typedef struct { uint32_t size; GUID guid; uint32_t flags; uintptr_t reserved; } SP_DEVICE_INTERFACE_DATA;

EXPORT BOOL SetupDiEnumDeviceInterfaces(intptr_t set, void *info, const GUID *guid, int index, SP_DEVICE_INTERFACE_DATA *data)
{
    pthread_mutex_lock(&lock);
    Object *o = object(set, DEVICE_SET);
    BOOL ok = o && index >= 0 && index < o->count && data->size == sizeof *data;
    if (ok) {
        data->guid = hid_guid;
        data->flags = 1;
        data->reserved = o->members[index] + 1;
    }
    pthread_mutex_unlock(&lock);
    if (!ok) errno = ERROR_NO_MORE_ITEMS;
    return ok;
}

/* The detail data is a DWORD cbSize followed by the path in UTF-16. */
EXPORT BOOL SetupDiGetDeviceInterfaceDetailW(intptr_t set, SP_DEVICE_INTERFACE_DATA *data, uint8_t *detail, int size, int *required, void *info)
{
    if (!object(set, DEVICE_SET) || data->reserved < 1 || data->reserved > NUM_DEVICES) { errno = ERROR_INVALID_HANDLE; return 0; }
    const char *path = devices[data->reserved - 1].path;
    int needed = 4 + 2 * (int)(strlen(path) + 1);
    if (required) *required = needed;
    if (!detail || size < needed) { errno = ERROR_INSUFFICIENT_BUFFER; return 0; }
    if (*(uint32_t *)detail != (sizeof(void *) == 8 ? 8 : 6)) { errno = ERROR_INVALID_HANDLE; return 0; }
    WCHAR *name = (WCHAR *)(detail + 4);
    for (int i = 0; ; i++) if ((name[i] = (unsigned char)path[i]) == 0) break;
    return 1;
}

EXPORT BOOL SetupDiDestroyDeviceInfoList(intptr_t set)
{
    pthread_mutex_lock(&lock);
    Object *o = object(set, DEVICE_SET);
    if (o) o->kind = FREE;
    pthread_mutex_unlock(&lock);
    return o != NULL;
}

/* ---------------------------------------------------------------- user32 */

typedef struct { uint32_t size, device_type, reserved; GUID class_guid; WCHAR name[1]; } DEV_BROADCAST_DEVICEINTERFACE;

EXPORT intptr_t RegisterDeviceNotification(void *window, const DEV_BROADCAST_DEVICEINTERFACE *filter, int flags)
{
    pthread_mutex_lock(&lock);
    intptr_t handle = 0;
    for (int i = 0; i < 16 && !handle; i++)
        if (!registrations[i].used) {
            registrations[i] = (Registration){window, filter->class_guid, 1};
            handle = i + 1;
        }
    pthread_mutex_unlock(&lock);
    return handle;
}

EXPORT BOOL UnregisterDeviceNotification(intptr_t handle)
{
    pthread_mutex_lock(&lock);
    BOOL ok = handle >= 1 && handle <= 16 && registrations[handle - 1].used;
    if (ok) registrations[handle - 1].used = 0;
    pthread_mutex_unlock(&lock);
    return ok;
}

/* A page below 2 GiB, so that its address fits the 32 bits an X11 ClientMessage carries. */
static void *low_page(void)
{
    for (uintptr_t hint = 0x10000000; hint < 0x80000000; hint += 0x1000000) {
        void *p = mmap((void *)hint, 4096, PROT_READ | PROT_WRITE, MAP_PRIVATE | MAP_ANONYMOUS, -1, 0);
        if (p == MAP_FAILED) continue;
        if ((uintptr_t)p < 0x80000000) return p;
        munmap(p, 4096);
    }
    return NULL;
}

/* Posts WM_DEVICECHANGE to every window registered for the HID class. */
static void broadcast(int device, int event)
{
    static Display *display;
    if (!display && !(display = XOpenDisplay(NULL))) return;
    DEV_BROADCAST_DEVICEINTERFACE *b = low_page();     /* kept: the window reads it later */
    if (!b) return;
    const char *path = devices[device].path;
    b->size = sizeof *b - sizeof b->name + 2 * (strlen(path) + 1);
    b->device_type = 5;
    b->class_guid = hid_guid;
    for (int i = 0; ; i++) if ((b->name[i] = (unsigned char)path[i]) == 0) break;
    Atom post = XInternAtom(display, "_SWF_PostMessageAtom", False);
    for (int i = 0; i < 16; i++) {
        if (!registrations[i].used || memcmp(&registrations[i].guid, &hid_guid, sizeof hid_guid)) continue;
        XEvent e;
        memset(&e, 0, sizeof e);
        e.xclient.type = ClientMessage;
        e.xclient.window = (Window)registrations[i].window;
        e.xclient.message_type = post;
        e.xclient.format = 32;
        e.xclient.data.l[0] = (long)registrations[i].window;
        e.xclient.data.l[1] = WM_DEVICECHANGE;
        e.xclient.data.l[2] = event;
        e.xclient.data.l[3] = (long)b;
        XSendEvent(display, e.xclient.window, False, NoEventMask, &e);
    }
    XFlush(display);
}

/* ---------------------------------------------------------------- controls for tests */

/* Unplugs (present 0) or replugs (present 1) adapter 1 or 2. A replugged adapter has lost its
 * settings and its old handles stay dead. */
EXPORT int stub_plug(int adapter, int present)
{
    int device = adapter == 1 ? 0 : adapter == 2 ? 2 : -1;
    if (device < 0 || devices[device].present == !!present) return 0;
    pthread_mutex_lock(&lock);
    devices[device].present = !!present;
    devices[device].generation++;
    devices[device].has_reply = 0;
    reset_settings(&devices[device].settings);
    pthread_mutex_unlock(&lock);
    broadcast(device, present ? DBT_DEVICEARRIVAL : DBT_DEVICEREMOVECOMPLETE);
    return 1;
}

EXPORT int stub_bus_speed(int adapter) { return devices[adapter == 1 ? 0 : 2].settings.speed; }
EXPORT int stub_pec(int adapter) { return devices[adapter == 1 ? 0 : 2].settings.pec; }

__attribute__((constructor)) static void start(void)
{
    for (int i = 0; i < NUM_DEVICES; i++) reset_settings(&devices[i].settings);
}
