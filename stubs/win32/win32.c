/*
 * Stand-in for the Windows DLLs that PointerLimiter calls (user32, gdi32, kernel32), for running
 * and testing it under Mono on Linux only; the program itself is unchanged. It exports exactly
 * the functions the program declares, with the 64-bit Windows signatures and struct layouts.
 *
 * What it does for real:
 *  - a Logitech receiver (keyboard, mouse and the two HID++ collections) and one other mouse;
 *    STUB_RECEIVER_PID sets the receiver's PID in hex (default C53E), "none" unplugs it;
 *  - raw input delivered to the registered window through GetMessageW / GetRawInputData;
 *  - a presenter behind the receiver that answers HID++ writes from its own feature table
 *    (STUB_HAPTICS: 1A00 by default, 19B0 or none) and buzzes with a line on stderr;
 *  - presenter input typed into the file or FIFO named by STUB_INPUT, one report a line:
 *    "hid <hex bytes>" or "mouse <dx> <dy> [<button flags>]";
 *  - the layered window's canvas (a DIB section in a memory DC), written by each
 *    UpdateLayeredWindow to the file named by STUB_FRAME as a PAM image with alpha.
 * The environment is read at each call. Windows error codes are handed back through errno,
 * which Mono reports as the last Win32 error.
 */
#include <errno.h>
#include <fcntl.h>
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <unistd.h>

typedef uint32_t UINT;
typedef int32_t BOOL;
typedef void *HANDLE;

#define ERROR_FILE_NOT_FOUND 2
#define ERROR_INVALID_HANDLE 6
#define ERROR_INVALID_PARAMETER 87
#define ERROR_INSUFFICIENT_BUFFER 122
#define WM_QUIT 0x12
#define WM_INPUT 0xFF
#define HEADER_SIZE 24 /* RAWINPUTHEADER: dwType, dwSize, hDevice, wParam */
#define DEVICE_BASE 0x100
#define FILE_BASE 0x200
#define DC_BASE 0x300
#define BITMAP_BASE 0x400
#define SLOTS 16

/* ---- the devices ----------------------------------------------------------------------- */

enum { KEYBOARD, MOUSE, HIDPP_SHORT, HIDPP_LONG, OTHER_MOUSE, DEVICES };
static const struct { const char *path; UINT type; uint16_t page, usage; } devices[DEVICES] = {
    {"\\\\?\\HID#VID_046D&PID_%s&MI_00#8&2a4e1c07&0&0000#{884b96c3-56ef-11d1-bc8c-00a0c91405dd}", 1, 1, 6},
    {"\\\\?\\HID#VID_046D&PID_%s&MI_01#8&1f3b9d22&0&0000#{378de44c-56ef-11d1-bc8c-00a0c91405dd}", 0, 1, 2},
    {"\\\\?\\HID#VID_046D&PID_%s&MI_02&Col01#8&3c5a7e10&0&0000#{4d1e55b2-f16f-11cf-88cb-001111000030}", 2, 0xFF00, 1},
    {"\\\\?\\HID#VID_046D&PID_%s&MI_02&Col02#8&3c5a7e10&0&0001#{4d1e55b2-f16f-11cf-88cb-001111000030}", 2, 0xFF00, 2},
    {"\\\\?\\HID#VID_1234&PID_5678#7&0b61d2aa&0&0000#{378de44c-56ef-11d1-bc8c-00a0c91405dd}", 0, 1, 2},
};

static const char *receiver_pid(void)
{
    const char *pid = getenv("STUB_RECEIVER_PID");
    return pid && *pid ? pid : "C53E";
}

static int plugged(int i)
{
    return i == OTHER_MOUSE || (i >= 0 && i < DEVICES && strcasecmp(receiver_pid(), "none") != 0);
}

static void device_path(int i, char *out, size_t size)
{
    snprintf(out, size, devices[i].path, receiver_pid());
}

UINT GetRawInputDeviceList(uint8_t *list, UINT *count, UINT entry)
{
    UINT n = 0;
    for (int i = 0; i < DEVICES; i++) {
        if (!plugged(i))
            continue;
        if (list && n < *count) {
            *(HANDLE *)(list + n * entry) = (HANDLE)(uintptr_t)(DEVICE_BASE + i);
            *(UINT *)(list + n * entry + 8) = devices[i].type;
        }
        n++;
    }
    if (list && *count < n) {
        *count = n;
        errno = ERROR_INSUFFICIENT_BUFFER;
        return (UINT)-1;
    }
    *count = n;
    return list ? n : 0;
}

UINT GetRawInputDeviceInfoW(HANDLE device, UINT command, void *data, UINT *size)
{
    int i = (int)((uintptr_t)device - DEVICE_BASE);
    if (!plugged(i)) {
        errno = ERROR_INVALID_HANDLE;
        return (UINT)-1;
    }
    if (command == 0x20000007) { /* RIDI_DEVICENAME, size in characters */
        char path[256];
        device_path(i, path, sizeof path);
        UINT chars = (UINT)strlen(path) + 1;
        if (!data || *size < chars) {
            *size = chars;
            if (!data)
                return 0;
            errno = ERROR_INSUFFICIENT_BUFFER;
            return (UINT)-1;
        }
        for (UINT c = 0; c < chars; c++)
            ((uint16_t *)data)[c] = (uint8_t)path[c];
        return chars;
    }
    if (command != 0x2000000B || (data && *size < 32)) { /* RIDI_DEVICEINFO */
        errno = ERROR_INVALID_PARAMETER;
        return (UINT)-1;
    }
    if (!data) {
        *size = 32;
        return 0;
    }
    UINT *info = data;
    memset(info, 0, 32);
    info[0] = 32;
    info[1] = devices[i].type;
    if (devices[i].type == 0) {
        info[3] = 5; /* buttons */
    } else if (devices[i].type == 1) {
        info[2] = 4;   /* keyboard type */
        info[7] = 104; /* keys */
    } else {
        info[2] = 0x046D;
        info[3] = (UINT)strtoul(receiver_pid(), NULL, 16);
        info[4] = 0x0112;
        ((uint16_t *)info)[10] = devices[i].page;
        ((uint16_t *)info)[11] = devices[i].usage;
    }
    return 32;
}

/* ---- windows, registrations and the message queue ------------------------------------ */

typedef struct { HANDLE hwnd; UINT message; uintptr_t wParam; intptr_t lParam; UINT time; int32_t x, y; UINT lPrivate; } MSG;
typedef struct Queued { MSG msg; struct Queued *next; } Queued;
typedef struct { UINT size; uint8_t bytes[]; } Packet;

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static pthread_cond_t arrived = PTHREAD_COND_INITIALIZER;
static Queued *queue;
static Packet *current; /* the WM_INPUT packet last handed out, freed by the next GetMessageW */
static struct { uint16_t page, usage; HANDLE hwnd; } registered[SLOTS];
static uintptr_t next_window = 0x1000;
static int reading;

static void post(HANDLE hwnd, UINT message, intptr_t lParam)
{
    Queued *q = calloc(1, sizeof *q), **end = &queue;
    q->msg.hwnd = hwnd;
    q->msg.message = message;
    q->msg.lParam = lParam;
    pthread_mutex_lock(&lock);
    while (*end)
        end = &(*end)->next;
    *end = q;
    pthread_cond_signal(&arrived);
    pthread_mutex_unlock(&lock);
}

HANDLE CreateWindowExW(UINT exStyle, const uint16_t *cls, const uint16_t *name, UINT style, int x, int y, int w, int h,
                       HANDLE parent, HANDLE menu, HANDLE instance, void *param)
{
    pthread_mutex_lock(&lock);
    HANDLE hwnd = (HANDLE)++next_window;
    pthread_mutex_unlock(&lock);
    return hwnd;
}

BOOL DestroyWindow(HANDLE hwnd)
{
    pthread_mutex_lock(&lock);
    for (int r = 0; r < SLOTS; r++)
        if (registered[r].hwnd == hwnd)
            registered[r].hwnd = NULL;
    for (Queued **q = &queue; *q;) {
        Queued *gone = *q;
        if (gone->msg.hwnd != hwnd) {
            q = &gone->next;
            continue;
        }
        *q = gone->next;
        if (gone->msg.message == WM_INPUT)
            free((void *)gone->msg.lParam);
        free(gone);
    }
    pthread_mutex_unlock(&lock);
    return 1;
}

BOOL PostMessageW(HANDLE hwnd, UINT message, uintptr_t wParam, intptr_t lParam)
{
    post(hwnd, message, lParam);
    return 1;
}

int GetMessageW(MSG *msg, HANDLE hwnd, UINT min, UINT max)
{
    pthread_mutex_lock(&lock);
    free(current);
    current = NULL;
    while (!queue)
        pthread_cond_wait(&arrived, &lock);
    Queued *q = queue;
    queue = q->next;
    *msg = q->msg;
    if (msg->message == WM_INPUT)
        current = (Packet *)msg->lParam;
    pthread_mutex_unlock(&lock);
    free(q);
    return msg->message != WM_QUIT;
}

intptr_t DispatchMessageW(const MSG *msg)
{
    return 0;
}

UINT GetRawInputData(HANDLE input, UINT command, void *data, UINT *size, UINT headerSize)
{
    Packet *p = input;
    if (command != 0x10000003 || headerSize != HEADER_SIZE || !p) { /* RID_INPUT */
        errno = ERROR_INVALID_PARAMETER;
        return (UINT)-1;
    }
    if (!data) {
        *size = p->size;
        return 0;
    }
    if (*size < p->size) {
        errno = ERROR_INSUFFICIENT_BUFFER;
        return (UINT)-1;
    }
    memcpy(data, p->bytes, p->size);
    return p->size;
}

/* Hands a report of a device to the window registered for its usage pair, if any. */
static void deliver(int device, const uint8_t *body, UINT bodySize)
{
    HANDLE hwnd = NULL;
    pthread_mutex_lock(&lock);
    for (int r = 0; r < SLOTS; r++)
        if (registered[r].hwnd && registered[r].page == devices[device].page && registered[r].usage == devices[device].usage)
            hwnd = registered[r].hwnd;
    pthread_mutex_unlock(&lock);
    if (!hwnd || !plugged(device))
        return;
    Packet *p = calloc(1, sizeof *p + HEADER_SIZE + bodySize);
    p->size = HEADER_SIZE + bodySize;
    *(UINT *)p->bytes = devices[device].type == 0 ? 0 : 2;
    *(UINT *)(p->bytes + 4) = p->size;
    *(HANDLE *)(p->bytes + 8) = (HANDLE)(uintptr_t)(DEVICE_BASE + device);
    *(uintptr_t *)(p->bytes + 16) = 1; /* RIM_INPUTSINK */
    memcpy(p->bytes + HEADER_SIZE, body, bodySize);
    post(hwnd, WM_INPUT, (intptr_t)p);
}

/* One HID report on a HID collection: RAWHID {dwSizeHid, dwCount = 1, report}. */
static void deliver_report(int device, const uint8_t *report, UINT length)
{
    uint8_t body[8 + 64];
    UINT *head = (UINT *)body;
    head[0] = length;
    head[1] = 1;
    memcpy(body + 8, report, length);
    deliver(device, body, 8 + length);
}

/* A line typed into STUB_INPUT. */
static void typed(char *line)
{
    uint8_t report[20] = {0};
    int dx, dy, buttons = 0;
    if (strncmp(line, "hid ", 4) == 0) {
        char *p = line + 4, *end;
        for (int n = 0; n < 20; n++, p = end) {
            long b = strtol(p, &end, 16);
            if (end == p)
                break;
            report[n] = (uint8_t)b;
        }
        deliver_report(HIDPP_LONG, report, 20);
    } else if (sscanf(line, "mouse %d %d %x", &dx, &dy, &buttons) >= 2) {
        uint8_t mouse[24] = {0}; /* RAWMOUSE: usFlags, pad, usButtonFlags, usButtonData, ulRawButtons, lLastX, lLastY, extra */
        *(uint16_t *)(mouse + 4) = (uint16_t)buttons;
        *(int32_t *)(mouse + 12) = dx;
        *(int32_t *)(mouse + 16) = dy;
        deliver(MOUSE, mouse, sizeof mouse);
    } else if (*line) {
        fprintf(stderr, "stub input: not understood: %s\n", line);
    }
}

/* Follows the file or FIFO named by STUB_INPUT (like tail -f), a line at a time. */
static void *read_input(void *unused)
{
    char path[4096] = "", line[512];
    size_t length = 0;
    int fd = -1;
    for (;;) {
        const char *wanted = getenv("STUB_INPUT");
        if (!wanted)
            wanted = "";
        if (strcmp(wanted, path) != 0) {
            if (fd >= 0)
                close(fd);
            fd = -1;
            length = 0;
            snprintf(path, sizeof path, "%s", wanted);
        }
        if (fd < 0 && *path)
            fd = open(path, O_RDONLY | O_NONBLOCK);
        char c;
        if (fd >= 0 && read(fd, &c, 1) == 1) {
            if (c != '\n') {
                if (length < sizeof line - 1)
                    line[length++] = c;
                continue;
            }
            line[length] = 0;
            length = 0;
            typed(line);
            continue;
        }
        usleep(20000);
    }
    return NULL;
}

BOOL RegisterRawInputDevices(const uint8_t *list, UINT count, UINT entry)
{
    if (entry != 16) {
        errno = ERROR_INVALID_PARAMETER;
        return 0;
    }
    pthread_mutex_lock(&lock);
    for (UINT i = 0; i < count; i++) {
        const uint8_t *rid = list + i * entry; /* usUsagePage, usUsage, dwFlags, hwndTarget */
        uint16_t page = *(const uint16_t *)rid, usage = *(const uint16_t *)(rid + 2);
        int free_slot = -1, r;
        for (r = 0; r < SLOTS; r++) {
            if (registered[r].hwnd && registered[r].page == page && registered[r].usage == usage)
                break;
            if (!registered[r].hwnd && free_slot < 0)
                free_slot = r;
        }
        if (r == SLOTS)
            r = free_slot;
        if (r < 0)
            continue;
        registered[r].page = page;
        registered[r].usage = usage;
        registered[r].hwnd = (*(const UINT *)(rid + 4) & 1) ? NULL : *(HANDLE const *)(rid + 8); /* RIDEV_REMOVE */
    }
    if (!reading) {
        pthread_t reader;
        reading = pthread_create(&reader, NULL, read_input, NULL) == 0;
    }
    pthread_mutex_unlock(&lock);
    return 1;
}

/* ---- the HID++ channel and the presenter behind it ----------------------------------- */

HANDLE CreateFileW(const uint16_t *name, UINT access, UINT share, void *security, UINT creation, UINT flags, HANDLE tmpl)
{
    char wanted[256], path[256];
    size_t n = 0;
    while (name[n] && n < sizeof wanted - 1) {
        wanted[n] = (char)name[n];
        n++;
    }
    wanted[n] = 0;
    for (int i = HIDPP_SHORT; i <= HIDPP_LONG; i++) {
        device_path(i, path, sizeof path);
        if (plugged(i) && strcasecmp(wanted, path) == 0)
            return (HANDLE)(uintptr_t)(FILE_BASE + i);
    }
    errno = ERROR_FILE_NOT_FOUND;
    return (HANDLE)(intptr_t)-1;
}

BOOL CloseHandle(HANDLE handle)
{
    return 1;
}

/* The presenter's features by index: root, FeatureSet, FirmwareInfo and the haptic one. */
static int features(uint16_t *ids)
{
    const char *haptics = getenv("STUB_HAPTICS");
    ids[0] = 0x0000;
    ids[1] = 0x0001;
    ids[2] = 0x0003;
    if (haptics && strcasecmp(haptics, "none") == 0)
        return 3;
    ids[3] = haptics && *haptics ? (uint16_t)strtoul(haptics, NULL, 16) : 0x1A00;
    return 4;
}

static void answer(const uint8_t *q)
{
    if (q[1] == 0xFF) { /* HID++ 1.0 to the receiver: only register writes (0x80) are known */
        uint8_t a[7] = {0x10, 0xFF, q[2], q[3]};
        if (q[2] != 0x80) {
            a[2] = 0x8F;
            a[3] = q[2];
            a[4] = q[3];
            a[5] = 0x01; /* invalid sub-id */
        }
        deliver_report(HIDPP_SHORT, a, 7);
        return;
    }
    if (q[1] != 1)
        return; /* no such paired device */
    uint16_t ids[4];
    int count = features(ids), index = q[2], function = q[3] >> 4, error = 0;
    uint8_t a[20] = {0x11, 0x01, q[2], q[3]};
    if (index >= count) {
        error = 6; /* invalid feature index */
    } else if (ids[index] == 0x0000 && function == 0) {
        uint16_t id = (uint16_t)(q[4] << 8 | q[5]);
        for (int i = 0; i < count; i++)
            if (ids[i] == id)
                a[4] = (uint8_t)i;
    } else if (ids[index] == 0x0001 && function == 0) {
        a[4] = (uint8_t)(count - 1);
    } else if (ids[index] == 0x0001 && function == 1) {
        if (q[4] >= count)
            error = 2; /* invalid argument */
        a[4] = (uint8_t)(ids[q[4] % count] >> 8);
        a[5] = (uint8_t)ids[q[4] % count];
    } else if (ids[index] == 0x0003 && function == 0) {
        a[4] = 2; /* entities: the application and the bootloader */
    } else if (ids[index] == 0x0003 && function == 1) {
        static const uint8_t entities[2][9] = {{0, 'A', 'P', 'P', 0x12, 0x01, 0x00, 0x17, 1}, {1, 'B', 'O', 'T', 0x03, 0x00, 0x00, 0x05, 0}};
        if (q[4] >= 2)
            error = 2;
        memcpy(a + 4, entities[q[4] % 2], 9);
    } else if (index == 3 && function == 1) {
        fprintf(stderr, "stub presenter: buzz (feature 0x%04X, %02X %02X)\n", ids[3], q[4], q[5]);
    } else {
        error = 7; /* invalid function */
    }
    if (error) {
        memset(a + 2, 0, sizeof a - 2);
        a[2] = 0xFF;
        a[3] = q[2];
        a[4] = q[3];
        a[5] = (uint8_t)error;
    }
    deliver_report(HIDPP_LONG, a, 20);
}

BOOL WriteFile(HANDLE file, const uint8_t *buffer, UINT length, UINT *written, void *overlapped)
{
    int i = (int)((uintptr_t)file - FILE_BASE);
    if (i != HIDPP_SHORT && i != HIDPP_LONG) {
        errno = ERROR_INVALID_HANDLE;
        return 0;
    }
    if (length != (i == HIDPP_SHORT ? 7u : 20u) || buffer[0] != (i == HIDPP_SHORT ? 0x10 : 0x11)) {
        errno = ERROR_INVALID_PARAMETER;
        return 0;
    }
    if (written)
        *written = length;
    answer(buffer);
    return 1;
}

/* ---- the layered window's canvas -------------------------------------------------------- */

static struct { int used; int bitmap; } dcs[SLOTS];
static struct { int used; int32_t width, height; uint8_t *bits; } bitmaps[SLOTS];

HANDLE CreateCompatibleDC(HANDLE hdc)
{
    for (int i = 0; i < SLOTS; i++)
        if (!dcs[i].used) {
            dcs[i].used = 1;
            dcs[i].bitmap = -1;
            return (HANDLE)(uintptr_t)(DC_BASE + i);
        }
    return NULL;
}

BOOL DeleteDC(HANDLE hdc)
{
    dcs[((uintptr_t)hdc - DC_BASE) & (SLOTS - 1)].used = 0;
    return 1;
}

HANDLE CreateDIBSection(HANDLE hdc, const uint8_t *info, UINT usage, void **bits, HANDLE section, UINT offset)
{
    int32_t width = *(const int32_t *)(info + 4), height = abs(*(const int32_t *)(info + 8));
    if (*(const uint16_t *)(info + 14) != 32 || width <= 0 || height <= 0) {
        errno = ERROR_INVALID_PARAMETER;
        return NULL;
    }
    for (int i = 0; i < SLOTS; i++)
        if (!bitmaps[i].used) {
            bitmaps[i].bits = calloc((size_t)width * height, 4);
            if (!bitmaps[i].bits)
                return NULL;
            bitmaps[i].used = 1;
            bitmaps[i].width = width;
            bitmaps[i].height = height;
            *bits = bitmaps[i].bits;
            return (HANDLE)(uintptr_t)(BITMAP_BASE + i);
        }
    return NULL;
}

HANDLE SelectObject(HANDLE hdc, HANDLE object)
{
    int d = (int)((uintptr_t)hdc - DC_BASE), old;
    if (d < 0 || d >= SLOTS || !dcs[d].used)
        return NULL;
    old = dcs[d].bitmap;
    dcs[d].bitmap = object ? (int)((uintptr_t)object - BITMAP_BASE) : -1;
    return old < 0 ? NULL : (HANDLE)(uintptr_t)(BITMAP_BASE + old);
}

BOOL DeleteObject(HANDLE object)
{
    int b = (int)((uintptr_t)object - BITMAP_BASE);
    if (b < 0 || b >= SLOTS || !bitmaps[b].used)
        return 0;
    free(bitmaps[b].bits);
    bitmaps[b].used = 0;
    return 1;
}

BOOL ShowWindow(HANDLE hwnd, int command)
{
    return 0;
}

/* Writes the presented part of the canvas to STUB_FRAME as PAM (RGB_ALPHA, not premultiplied). */
BOOL UpdateLayeredWindow(HANDLE hwnd, HANDLE hdcDst, const int32_t *dst, const int32_t *size, HANDLE hdcSrc,
                         const int32_t *src, UINT key, const UINT *blend, UINT flags)
{
    int d = (int)((uintptr_t)hdcSrc - DC_BASE);
    if (d < 0 || d >= SLOTS || !dcs[d].used || dcs[d].bitmap < 0) {
        errno = ERROR_INVALID_PARAMETER;
        return 0;
    }
    const char *frame = getenv("STUB_FRAME");
    if (!frame || !*frame)
        return 1;
    char temporary[4200];
    snprintf(temporary, sizeof temporary, "%s.part", frame);
    FILE *f = fopen(temporary, "wb");
    if (!f)
        return 0;
    int32_t width = size[0], height = size[1];
    fprintf(f, "P7\nWIDTH %d\nHEIGHT %d\nDEPTH 4\nMAXVAL 255\nTUPLTYPE RGB_ALPHA\nENDHDR\n", width, height);
    for (int y = 0; y < height; y++)
        for (int x = 0; x < width; x++) {
            int sx = src[0] + x, sy = src[1] + y;
            uint8_t out[4] = {0};
            if (sx < bitmaps[dcs[d].bitmap].width && sy < bitmaps[dcs[d].bitmap].height) {
                const uint8_t *p = bitmaps[dcs[d].bitmap].bits + ((size_t)sy * bitmaps[dcs[d].bitmap].width + sx) * 4;
                out[3] = p[3];
                for (int c = 0; c < 3 && p[3]; c++)
                    out[c] = (uint8_t)(p[2 - c] * 255 / p[3] > 255 ? 255 : p[2 - c] * 255 / p[3]);
            }
            fwrite(out, 1, 4, f);
        }
    fclose(f);
    return rename(temporary, frame) == 0;
}
