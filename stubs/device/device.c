/*
 * Stand-in for the terminal: Windows CE's coredll, the radio's UnitApi and the scanner's
 * BCDCore.dll, which are not to be had off the device. One library with one state, loaded as
 * libcoredll.so, and linked as libCoredll.so, libUnitApi.so and libBCDCore.so.
 * It holds what the code calls and nothing more, and reads the device console: one command a
 * line from standard input, or through DeviceCommand (see the README).
 */
#include <pthread.h>
#include <stdarg.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/mman.h>
#include <dlfcn.h>

typedef int BOOL;
typedef uint16_t WCHAR;

#define ERROR_FILE_NOT_FOUND 2
#define ERROR_GEN_FAILURE 31
#define ERROR_NOT_SUPPORTED 50
#define ERROR_INVALID_PARAMETER 87
#define ERROR_INSUFFICIENT_BUFFER 122
#define ERROR_NO_MORE_ITEMS 259

#define WM_COMMAND 0x111
#define WM_LBUTTONDOWN 0x201
#define WM_SCANNED 31607

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static __thread int last_error;

static BOOL fail(int error) { last_error = error; return 0; }
int GetLastError(void) { return last_error; }

/* One line on standard output, at once. */
__attribute__((format(printf, 1, 2))) static void say(const char *fmt, ...)
{
    va_list ap;
    va_start(ap, fmt);
    vprintf(fmt, ap);
    va_end(ap);
    putchar('\n');
    fflush(stdout);
}

/* UTF-16 text printed as UTF-8 (the basic plane is enough for the menu texts). */
static void put_utf16(char *out, size_t size, const WCHAR *s)
{
    size_t n = 0;
    for (; s && *s && n + 4 < size; s++) {
        unsigned c = *s;
        if (c < 0x80) out[n++] = (char)c;
        else if (c < 0x800) { out[n++] = (char)(0xC0 | c >> 6); out[n++] = (char)(0x80 | (c & 0x3F)); }
        else { out[n++] = (char)(0xE0 | c >> 12); out[n++] = (char)(0x80 | (c >> 6 & 0x3F)); out[n++] = (char)(0x80 | (c & 0x3F)); }
    }
    out[n] = 0;
}

static size_t wlen(const WCHAR *s) { size_t n = 0; while (s[n]) n++; return n; }

/* ---- Local heap: below 2 GiB, as on the 32-bit terminal ---- */
#define HEAP_SIZE (16u << 20)
typedef struct block { uint32_t size; uint32_t next; uint64_t pad; } block; /* 16-byte header */
static uint8_t *heap;
static uint32_t heap_top, heap_free;
static int heap_tried;

void *LocalAlloc(unsigned flags, unsigned bytes)
{
    (void)flags;
    uint32_t size = (bytes + 15) & ~15u, *link;
    void *mem = NULL;
    pthread_mutex_lock(&lock);
    if (!heap_tried) {
        heap_tried = 1;
        void *p = mmap((void *)0x20000000, HEAP_SIZE, PROT_READ | PROT_WRITE, MAP_PRIVATE | MAP_ANONYMOUS, -1, 0);
        if (p != MAP_FAILED && (uintptr_t)p + HEAP_SIZE <= 0x80000000u) heap = p;
        heap_top = 16;
    }
    for (link = &heap_free; heap && *link; link = &((block *)(heap + *link))->next)
        if (((block *)(heap + *link))->size >= size) {
            block *b = (block *)(heap + *link);
            *link = b->next;
            mem = b + 1;
            break;
        }
    if (heap && !mem && heap_top + 16 + size <= HEAP_SIZE) {
        block *b = (block *)(heap + heap_top);
        b->size = size;
        heap_top += 16 + size;
        mem = b + 1;
    }
    pthread_mutex_unlock(&lock);
    if (!mem) { fail(ERROR_INSUFFICIENT_BUFFER); return NULL; }
    memset(mem, 0, ((block *)mem - 1)->size);
    return mem;
}

void *LocalFree(void *mem)
{
    if (!mem) return NULL;
    pthread_mutex_lock(&lock);
    block *b = (block *)mem - 1;
    b->next = heap_free;
    heap_free = (uint32_t)((uint8_t *)b - heap);
    pthread_mutex_unlock(&lock);
    return NULL;
}

/* ---- Windows and their queues of posted messages ---- */
#define MAX_WINDOWS 32
#define QUEUE_SIZE 64
typedef struct { int msg; intptr_t wparam, lparam; } posted;
static struct window { int alive, head, count; posted queue[QUEUE_SIZE]; } windows[MAX_WINDOWS];

static struct window *window_of(intptr_t hwnd)
{
    return hwnd > 0 && hwnd <= MAX_WINDOWS && windows[hwnd - 1].alive ? &windows[hwnd - 1] : NULL;
}

intptr_t CreateMessageWindow(void)
{
    intptr_t hwnd = 0;
    pthread_mutex_lock(&lock);
    for (int i = 0; i < MAX_WINDOWS && !hwnd; i++)
        if (!windows[i].alive) {
            memset(&windows[i], 0, sizeof windows[i]);
            windows[i].alive = 1;
            hwnd = i + 1;
        }
    pthread_mutex_unlock(&lock);
    return hwnd;
}

BOOL DestroyWindow(intptr_t hwnd)
{
    pthread_mutex_lock(&lock);
    struct window *w = window_of(hwnd);
    if (w) w->alive = 0;
    pthread_mutex_unlock(&lock);
    return w != NULL;
}

BOOL PostMessage(intptr_t hwnd, int msg, intptr_t wparam, intptr_t lparam)
{
    pthread_mutex_lock(&lock);
    struct window *w = window_of(hwnd);
    BOOL ok = w && w->count < QUEUE_SIZE;
    if (ok) w->queue[(w->head + w->count++) % QUEUE_SIZE] = (posted){msg, wparam, lparam};
    pthread_mutex_unlock(&lock);
    return ok;
}

/* Takes the oldest posted message of the window off its queue. */
BOOL GetPostedMessage(intptr_t hwnd, int *msg, intptr_t *wparam, intptr_t *lparam)
{
    pthread_mutex_lock(&lock);
    struct window *w = window_of(hwnd);
    BOOL ok = w && w->count > 0;
    if (ok) {
        posted p = w->queue[w->head];
        w->head = (w->head + 1) % QUEUE_SIZE;
        w->count--;
        *msg = p.msg; *wparam = p.wparam; *lparam = p.lparam;
    }
    pthread_mutex_unlock(&lock);
    return ok;
}

#define MAX_MESSAGES 32
static char *message_names[MAX_MESSAGES];

int RegisterWindowMessage(const char *name)
{
    int i;
    pthread_mutex_lock(&lock);
    for (i = 0; i < MAX_MESSAGES && message_names[i] && strcmp(message_names[i], name); i++)
        ;
    if (i < MAX_MESSAGES && !message_names[i]) message_names[i] = strdup(name);
    pthread_mutex_unlock(&lock);
    return i < MAX_MESSAGES ? 0xC000 + i : 0;
}

/* ---- The tray icon ---- */
typedef struct { int cbSize; intptr_t hWnd; int uID, uFlags, uCallbackMessage; intptr_t hIcon; } NOTIFYICONDATA;
#define NIM_ADD 0
#define NIM_MODIFY 1
#define NIM_DELETE 2
#define NIF_MESSAGE 1
#define NIF_ICON 2
static struct { int shown; intptr_t hwnd; int callback; intptr_t icon; } tray;

BOOL Shell_NotifyIcon(int message, const NOTIFYICONDATA *data)
{
    if (!data) return fail(ERROR_INVALID_PARAMETER);
    if (message == NIM_ADD && !tray.shown) {
        tray.shown = 1;
        tray.hwnd = data->hWnd;
        tray.callback = data->uFlags & NIF_MESSAGE ? data->uCallbackMessage : 0;
        tray.icon = data->uFlags & NIF_ICON ? data->hIcon : 0;
        say("tray: icon added (icon %#lx)", (long)tray.icon);
    } else if (message == NIM_MODIFY && tray.shown) {
        if (data->uFlags & NIF_ICON) tray.icon = data->hIcon;
        if (data->uFlags & NIF_MESSAGE) tray.callback = data->uCallbackMessage;
        say("tray: icon changed (icon %#lx)", (long)tray.icon);
    } else if (message == NIM_DELETE && tray.shown) {
        tray.shown = 0;
        say("tray: icon removed");
    } else {
        return fail(ERROR_INVALID_PARAMETER);
    }
    return 1;
}

BOOL DestroyIcon(void *icon) { return icon != NULL; }

/* ---- Popup menus ---- */
#define MAX_MENUS 8
#define MAX_ITEMS 8
static struct menu { int alive, count; intptr_t ids[MAX_ITEMS]; WCHAR *texts[MAX_ITEMS]; } menus[MAX_MENUS];
static struct { int menu; intptr_t hwnd; } shown_menu;

static struct menu *menu_of(intptr_t h)
{
    return h > 0 && h <= MAX_MENUS && menus[h - 1].alive ? &menus[h - 1] : NULL;
}

intptr_t CreatePopupMenu(void)
{
    for (int i = 0; i < MAX_MENUS; i++)
        if (!menus[i].alive) {
            memset(&menus[i], 0, sizeof menus[i]);
            menus[i].alive = 1;
            return i + 1;
        }
    return 0;
}

#define MF_BYPOSITION 0x400
BOOL InsertMenu(int hmenu, int position, int flags, intptr_t id, const WCHAR *text)
{
    struct menu *m = menu_of(hmenu);
    if (!m || m->count == MAX_ITEMS) return fail(ERROR_INVALID_PARAMETER);
    /* By position, -1 or a position past the end appends; by command, too (the code has none). */
    int at = flags & MF_BYPOSITION && position >= 0 && position < m->count ? position : m->count;
    memmove(&m->ids[at + 1], &m->ids[at], (m->count - at) * sizeof m->ids[0]);
    memmove(&m->texts[at + 1], &m->texts[at], (m->count - at) * sizeof m->texts[0]);
    size_t n = text ? wlen(text) : 0;
    m->texts[at] = calloc(n + 1, sizeof(WCHAR));
    if (n) memcpy(m->texts[at], text, n * sizeof(WCHAR));
    m->ids[at] = id;
    m->count++;
    return 1;
}

BOOL TrackPopupMenuEx(intptr_t hmenu, int flags, int x, int y, intptr_t hwnd, void *params)
{
    (void)flags; (void)x; (void)y; (void)params;
    struct menu *m = menu_of(hmenu);
    if (!m) return fail(ERROR_INVALID_PARAMETER);
    shown_menu.menu = (int)hmenu;
    shown_menu.hwnd = hwnd;
    for (int i = 0; i < m->count; i++) {
        char text[256];
        put_utf16(text, sizeof text, m->texts[i]);
        say("menu: %d %s", i + 1, text);
    }
    return 1;
}

BOOL DestroyMenu(intptr_t hmenu)
{
    struct menu *m = menu_of(hmenu);
    if (!m) return fail(ERROR_INVALID_PARAMETER);
    for (int i = 0; i < m->count; i++) free(m->texts[i]);
    m->alive = 0;
    if (shown_menu.menu == hmenu) shown_menu.menu = 0;
    return 1;
}

/* ---- The radio (UnitApi) and NDISUIO ---- */
static struct { int radio_on, link_up, rssi; char ssid[33]; } radio;

void WLanTurnon(BOOL on) { radio.radio_on = on; }

#define NDISUIO_HANDLE 0x55494F31
int CreateFile(const char *name, int access, int share, int security, int disposition, int flags, int templ)
{
    (void)access; (void)share; (void)security; (void)disposition; (void)flags; (void)templ;
    if (name && strcmp(name, "UIO1:") == 0) return NDISUIO_HANDLE;
    fail(ERROR_FILE_NOT_FOUND);
    return -1;
}

BOOL CloseHandle(int handle) { return handle == NDISUIO_HANDLE ? 1 : fail(ERROR_INVALID_PARAMETER); }

#define IOCTL_NDISUIO_QUERY_OID_VALUE 0x120804
#define IOCTL_NDISUIO_QUERY_BINDING 0x12080C
#define IOCTL_NDISUIO_NIC_STATISTICS 0x120824
#define OID_GEN_PHYSICAL_MEDIUM 0x10202
#define OID_802_11_SSID 0xD010102
#define OID_802_11_RSSI 0xD010206

static const struct { const WCHAR *name; int medium; } adapters[] = {
    {u"ETHER1", 0 /* NdisPhysicalMediumUnspecified */},
    {u"WLAN1", 1 /* NdisPhysicalMediumWirelessLan */},
};
#define ADAPTERS (int)(sizeof adapters / sizeof adapters[0])

static uint32_t get32(const uint8_t *b, int at) { uint32_t v; memcpy(&v, b + at, 4); return v; }
static void put32(uint8_t *b, int at, uint32_t v) { memcpy(b + at, &v, 4); }

/* The adapter whose name the record points to, with a 32-bit pointer at offset 4. */
static int adapter_named(const uint8_t *record)
{
    const WCHAR *name = (const WCHAR *)(uintptr_t)get32(record, 4);
    for (int i = 0; name && i < ADAPTERS; i++)
        if (wlen(name) == wlen(adapters[i].name) && !memcmp(name, adapters[i].name, wlen(name) * 2)) return i;
    return -1;
}

static BOOL query_binding(const uint8_t *in, int insize, uint8_t *out, int outsize, int *returned)
{
    if (!in || insize < 4) return fail(ERROR_INVALID_PARAMETER);
    uint32_t index = get32(in, 0);
    if (index >= ADAPTERS) return fail(ERROR_NO_MORE_ITEMS);
    int bytes = (int)(wlen(adapters[index].name) + 1) * 2;
    if (!out || outsize < 20 + bytes) return fail(ERROR_INSUFFICIENT_BUFFER);
    put32(out, 0, index);
    put32(out, 4, 20);    /* DeviceNameOffset */
    put32(out, 8, bytes); /* DeviceNameLength, with the closing NUL */
    put32(out, 12, 0);    /* no description */
    put32(out, 16, 0);
    memcpy(out + 20, adapters[index].name, bytes);
    if (returned) *returned = 20 + bytes;
    return 1;
}

static BOOL query_oid(const uint8_t *in, uint8_t *out, int outsize, int *returned)
{
    if (!in || !out || outsize < 12) return fail(ERROR_INVALID_PARAMETER);
    uint32_t oid = get32(in, 0);
    int adapter = adapter_named(in);
    if (adapter < 0) return fail(ERROR_FILE_NOT_FOUND);
    if (oid == OID_GEN_PHYSICAL_MEDIUM) {
        put32(out, 8, (uint32_t)adapters[adapter].medium);
        if (returned) *returned = 12;
        return 1;
    }
    if (adapters[adapter].medium != 1 || (oid != OID_802_11_SSID && oid != OID_802_11_RSSI)) return fail(ERROR_NOT_SUPPORTED);
    pthread_mutex_lock(&lock);
    int up = radio.radio_on && radio.link_up, rssi = radio.rssi;
    char ssid[33];
    memcpy(ssid, radio.ssid, sizeof ssid);
    pthread_mutex_unlock(&lock);
    if (!up) return fail(ERROR_GEN_FAILURE);
    if (oid == OID_802_11_RSSI) {
        put32(out, 8, (uint32_t)rssi);
        if (returned) *returned = 12;
        return 1;
    }
    int n = (int)strlen(ssid); /* NDIS_802_11_SSID: length, then up to 32 bytes */
    if (outsize < 12 + n) return fail(ERROR_INSUFFICIENT_BUFFER);
    put32(out, 8, (uint32_t)n);
    memcpy(out + 12, ssid, n);
    if (returned) *returned = 12 + n;
    return 1;
}

static BOOL nic_statistics(uint8_t *out, int outsize, int *returned)
{
    if (!out || outsize < 20) return fail(ERROR_INSUFFICIENT_BUFFER);
    int adapter = adapter_named(out);
    if (adapter < 0) return fail(ERROR_FILE_NOT_FOUND);
    pthread_mutex_lock(&lock);
    int up = adapters[adapter].medium == 1 && radio.radio_on && radio.link_up;
    pthread_mutex_unlock(&lock);
    put32(out, 16, up ? 0 : 1); /* MediaState: 0 connected, 1 disconnected */
    if (returned) *returned = outsize;
    return 1;
}

BOOL DeviceIoControl(int handle, int code, uint8_t *in, int insize, uint8_t *out, int outsize, int *returned, int *overlapped)
{
    (void)overlapped;
    if (handle != NDISUIO_HANDLE) return fail(ERROR_INVALID_PARAMETER);
    switch (code) {
    case IOCTL_NDISUIO_QUERY_BINDING: return query_binding(in, insize, out, outsize, returned);
    case IOCTL_NDISUIO_QUERY_OID_VALUE: return query_oid(in, out, outsize, returned);
    case IOCTL_NDISUIO_NIC_STATISTICS: return nic_statistics(out, outsize, returned);
    }
    return fail(ERROR_NOT_SUPPORTED);
}

/* ---- The scanner (BCDCore.dll) ---- */
typedef struct {
    uint8_t *pBitmapFileHeader; uint32_t uBitmapFileHeaderSize;
    uint8_t *pBitmapInfoHeader; uint32_t uBitmapInfoHeaderSize;
    uint8_t *pRgbQuad; uint32_t uRgbQuadSize;
    uint8_t *pImageData; uint32_t uImageDataSize;
} BmpFormat;

#define MAX_TYPE 16
static const struct { int type; const WCHAR *name; } symbologies[] = {
    {1, u"Code 39"}, {2, u"Codabar"}, {3, u"Code 128"}, {4, u"Interleaved 2 of 5"},
    {5, u"UPC-A"}, {6, u"UPC-E"}, {7, u"EAN-13"}, {8, u"EAN-8"}, {9, u"QR Code"},
};
#define DEFAULT_TYPE 7
static struct {
    int open, enabled, autoscan, trigger_enabled, trigger_on, beep, vibrator, id, aimer, illumination;
    int lights_mode, image_mode, stream, off[MAX_TYPE + 1];
    unsigned result_type, timeout, interval, length;
    intptr_t hwnd;
    int bar_type;
    WCHAR data[256];
    char success_sound[260], fail_sound[260];
} scanner;

void *BcdOpen(void) { scanner.open = 1; scanner.trigger_enabled = 1; return (void *)1; }
void BcdClose(void) { scanner.open = scanner.enabled = 0; scanner.stream = 0; }
void BcdSetResultType(unsigned type) { scanner.result_type = type; }
void BcdSetHWND(intptr_t hwnd) { scanner.hwnd = hwnd; }
void BcdEnable(BOOL on) { scanner.enabled = on; }
BOOL BcdIsEnabled(void) { return scanner.open && scanner.enabled; }
void BcdEanbleAutoScan(BOOL on) { scanner.autoscan = on; }
void BcdSetAutoScanInterval(unsigned ms) { scanner.interval = ms; }
void BcdTrigTurnOn(BOOL on) { scanner.trigger_on = on; }
void BcdSetTrigTimeout(unsigned ms) { scanner.timeout = ms; }
void BcdTriggerEnable(BOOL on) { scanner.trigger_enabled = on; }
BOOL BcdIsTriggerEnabled(void) { return scanner.trigger_enabled; }
void BcdEnableBeep(BOOL on) { scanner.beep = on; }
void BcdEnableVibrator(BOOL on) { scanner.vibrator = on; }
void BcdEnableID(BOOL on) { scanner.id = on; }
void BcdSetSuccessSound(const char *file) { snprintf(scanner.success_sound, sizeof scanner.success_sound, "%s", file ? file : ""); }
void BcdSetFailSound(const char *file) { snprintf(scanner.fail_sound, sizeof scanner.fail_sound, "%s", file ? file : ""); }
BOOL BcdAimerOn(BOOL on) { scanner.aimer = on; return scanner.open; }
BOOL BcdIlluminationOn(BOOL on) { scanner.illumination = on; return scanner.open; }
BOOL BcdSetScanLightsMode(int mode) { scanner.lights_mode = mode; return scanner.open; }
void BcdSetScanImageMode(int mode) { scanner.image_mode = mode; }

void BcdEnableBarcode(int type, BOOL on)
{
    if (type >= 0 && type <= MAX_TYPE) scanner.off[type] = !on;
}

BOOL BcdEnableALLBarcode(BOOL on)
{
    for (int i = 0; i <= MAX_TYPE; i++) scanner.off[i] = !on;
    return 1;
}

const WCHAR *BcdGetString(void) { return scanner.data; }
unsigned BcdGetLength(void) { return scanner.length; }
int BcdGetBarType(void) { return scanner.bar_type; }
const WCHAR *BcdGetModelName(void) { return u"Terminal stand-in"; }
const WCHAR *BcdGetModelSerialNumber(void) { return u"STANDIN-0001"; }

const WCHAR *BcdGetBarTypeString(unsigned type)
{
    for (size_t i = 0; i < sizeof symbologies / sizeof symbologies[0]; i++)
        if (symbologies[i].type == (int)type) return symbologies[i].name;
    return u"Unknown";
}

/* Images: a small 32-bit grey picture; under Mono an HBITMAP is a libgdiplus bitmap. */
#define IMAGE_W 64
#define IMAGE_H 48
#define IMAGE_BYTES (IMAGE_W * 4 * IMAGE_H)
static void *gdiplus(const char *name)
{
    void *lib = dlopen("libgdiplus.so.0", RTLD_NOW);
    if (!lib) lib = dlopen("libgdiplus.so", RTLD_NOW);
    return lib ? dlsym(lib, name) : NULL;
}

void *BcdCreateDIBSection(BmpFormat *bmp)
{
    int (*create)(int, int, int, int, void *, void **) = (int (*)(int, int, int, int, void *, void **))gdiplus("GdipCreateBitmapFromScan0");
    if (!bmp || !create) return NULL;
    uint8_t *file = calloc(1, 14 + 40 + IMAGE_BYTES);
    bmp->pBitmapFileHeader = file;
    bmp->uBitmapFileHeaderSize = 14;
    bmp->pBitmapInfoHeader = file + 14;
    bmp->uBitmapInfoHeaderSize = 40;
    bmp->pRgbQuad = NULL;
    bmp->uRgbQuadSize = 0;
    bmp->pImageData = file + 54;
    bmp->uImageDataSize = IMAGE_BYTES;
    memcpy(file, "BM", 2);
    put32(file, 2, 54 + IMAGE_BYTES);
    put32(file, 10, 54);
    put32(file, 14, 40);
    put32(file, 18, IMAGE_W);
    put32(file, 22, (uint32_t)-IMAGE_H); /* top-down */
    put32(file, 26, 1 | 32 << 16);       /* planes, bits per pixel */
    put32(file, 34, IMAGE_BYTES);
    void *bitmap = NULL;
    if (create(IMAGE_W, IMAGE_H, IMAGE_W * 4, 0x22009 /* PixelFormat32bppRGB */, bmp->pImageData, &bitmap) != 0) {
        free(file);
        return NULL;
    }
    return bitmap;
}

void BcdDestroyDIBSection(void *bitmap)
{
    int (*dispose)(void *) = (int (*)(void *))gdiplus("GdipDisposeImage");
    if (bitmap && dispose) dispose(bitmap);
}

/* The picture in front of the reader: plain grey. */
static BOOL picture(uint8_t *buffer, unsigned *size)
{
    if (!buffer || !scanner.open) return 0;
    for (unsigned i = 0; i < IMAGE_BYTES; i++) buffer[i] = i % 4 == 3 ? 0xFF : 0x80; /* B, G, R, unused */
    if (size) *size = IMAGE_BYTES;
    return 1;
}

BOOL BcdGetCaptureImage(uint8_t *buffer, unsigned *size) { return picture(buffer, size); }
BOOL BcdImageStreamInit(void) { if (scanner.open) scanner.stream = 1; return scanner.open; }
BOOL BcdImageStreamStart(void) { if (scanner.stream) scanner.stream = 2; return scanner.stream == 2; }
BOOL BcdImageStreamStop(void) { if (scanner.stream == 2) { scanner.stream = 1; return 1; } return 0; }
BOOL BcdImageStreamRead(uint8_t *buffer, unsigned *size) { return scanner.stream == 2 && picture(buffer, size); }

/* ---- The device console ---- */
/* A read of DATA posts WM_SCANNED with LParam 0; a misread (no DATA) posts it with LParam 1
 * and leaves the last read as it was. */
static void scan(const char *data, int type)
{
    if (!scanner.open || !scanner.enabled || (data && type >= 0 && type <= MAX_TYPE && scanner.off[type])) {
        say("scanner: nothing read");
        return;
    }
    if (data) {
        size_t n = 0;
        for (; data[n] && n < 255; n++) scanner.data[n] = (unsigned char)data[n];
        scanner.data[n] = 0;
        scanner.length = (unsigned)n;
        scanner.bar_type = type;
    }
    PostMessage(scanner.hwnd, WM_SCANNED, 0, data ? 0 : 1);
}

void DeviceCommand(const char *line)
{
    char word[16] = "", text[256] = "";
    int number = 0, fields = sscanf(line, "%15s %255s %d", word, text, &number);
    if (fields < 1) return;
    if (!strcmp(word, "link") && fields == 3) {
        pthread_mutex_lock(&lock);
        snprintf(radio.ssid, sizeof radio.ssid, "%s", text);
        radio.rssi = number;
        radio.link_up = 1;
        pthread_mutex_unlock(&lock);
    } else if (!strcmp(word, "nolink")) {
        radio.link_up = 0;
    } else if (!strcmp(word, "scan") && fields >= 2) {
        scan(text, fields == 3 ? number : DEFAULT_TYPE);
    } else if (!strcmp(word, "misread")) {
        scan(NULL, 0);
    } else if (!strcmp(word, "tap")) {
        if (tray.shown) PostMessage(tray.hwnd, tray.callback, 0, WM_LBUTTONDOWN);
        else say("tray: no icon");
    } else if (!strcmp(word, "menu") && sscanf(line, "%*s %d", &number) == 1) {
        struct menu *m = menu_of(shown_menu.menu);
        if (m && number >= 1 && number <= m->count) {
            PostMessage(shown_menu.hwnd, WM_COMMAND, m->ids[number - 1], 0);
            shown_menu.menu = 0;
        } else {
            say("menu: not shown");
        }
    } else {
        say("device: link SSID RSSI | nolink | scan DATA [TYPE] | misread | tap | menu N");
    }
}

static void *console(void *unused)
{
    (void)unused;
    char line[512];
    while (fgets(line, sizeof line, stdin)) DeviceCommand(line);
    return NULL;
}

__attribute__((constructor)) static void start_console(void)
{
    pthread_t thread;
    if (pthread_create(&thread, NULL, console, NULL) == 0) pthread_detach(thread);
}
