/*
 * Stand-in for coredll.dll, the system library of the Windows Mobile device. It is not the
 * device: it gives the entry points that the code imports, each doing the device's work plainly
 * on this machine. Built as libcoredll.so (and libCoreDll.so) beside each assembly that imports it.
 *
 * Strings and StringBuilders arrive from Mono as UTF-8 (the imports name no CharSet).
 * Settings (environment variables):
 *   COREDLL_PLATFORM  platform type given by SystemParametersInfo (default PocketPC; SmartPhone)
 *   COREDLL_OEMINFO   the device's OEM name (default empty)
 *   COREDLL_DPI       the screen's dpi (default 96; 192 for a VGA device)
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <unistd.h>

typedef uint16_t WCHAR;

static uint32_t rd16(const uint8_t *p) { return p[0] | p[1] << 8; }
static uint32_t rd32(const uint8_t *p) { return rd16(p) | rd16(p + 2) << 16; }

/* ---- modules: a PE file mapped by its sections; the handle is the image base ---- */

static uint32_t image_size(const uint8_t *base) { return rd32(base + rd32(base + 0x3c) + 24 + 56); }

/* A name that does not open as given is looked for beside this library, that is in the program's
 * folder, where the device finds a bare name. */
void *LoadLibrary(const char *path)
{
    FILE *f = fopen(path, "rb");
    Dl_info self;
    char beside[4096];
    if (!f && dladdr((void *)LoadLibrary, &self) && strrchr(self.dli_fname, '/')) {
        snprintf(beside, sizeof beside, "%.*s/%s", (int)(strrchr(self.dli_fname, '/') - self.dli_fname), self.dli_fname, path);
        f = fopen(beside, "rb");
    }
    if (!f) return NULL;
    fseek(f, 0, SEEK_END);
    long len = ftell(f);
    fseek(f, 0, SEEK_SET);
    uint8_t *file = malloc(len > 0 ? len : 1), *image = NULL;
    if (len < 0x40 || fread(file, 1, len, f) != (size_t)len) goto out;
    uint32_t pe = rd32(file + 0x3c);
    if (file[0] != 'M' || file[1] != 'Z' || pe + 24 + 64 > (uint32_t)len || memcmp(file + pe, "PE\0\0", 4)) goto out;
    const uint8_t *opt = file + pe + 24;
    if (rd16(opt) != 0x10b && rd16(opt) != 0x20b) goto out;
    uint32_t size = rd32(opt + 56), headers = rd32(opt + 60), sections = rd16(file + pe + 6);
    const uint8_t *sec = opt + rd16(file + pe + 20);
    if (size < headers || headers > (uint32_t)len || sec + 40 * sections > file + len) goto out;
    image = calloc(1, size);
    memcpy(image, file, headers);
    for (uint32_t i = 0; i < sections; i++, sec += 40) {
        uint32_t va = rd32(sec + 12), raw = rd32(sec + 16), from = rd32(sec + 20);
        if (va > size || from > (uint32_t)len) continue;
        if (raw > size - va) raw = size - va;
        if (raw > len - from) raw = len - from;
        memcpy(image + va, file + from, raw);
    }
out:
    fclose(f);
    free(file);
    return image;
}

int FreeLibrary(void *module)
{
    free(module);
    return module != NULL;
}

/* The data of resource type/name (first language), or NULL. */
static const uint8_t *find_resource(const uint8_t *base, uint32_t type, uint32_t name, uint32_t *length)
{
    if (!base) return NULL;
    uint32_t size = image_size(base), pe = rd32(base + 0x3c);
    const uint8_t *opt = base + pe + 24;
    uint32_t root = rd32(opt + (rd16(opt) == 0x20b ? 112 : 96) + 2 * 8);
    if (!root || root + 16 > size) return NULL;
    uint32_t dir = root, want[3] = {type, name, 0};
    for (int level = 0; level < 3; level++) {
        const uint8_t *d = base + dir;
        uint32_t named = rd16(d + 12), count = named + rd16(d + 14), i = level == 2 ? 0 : named;
        for (; i < count && dir + 16 + 8 * (i + 1) <= size; i++) {
            if (level == 2 || rd32(d + 16 + 8 * i) == want[level]) break;
        }
        if (i >= count || dir + 16 + 8 * (i + 1) > size) return NULL;
        dir = root + (rd32(d + 16 + 8 * i + 4) & 0x7fffffff);
        if (dir + 16 > size) return NULL;
    }
    uint32_t rva = rd32(base + dir), len = rd32(base + dir + 4);
    if (rva > size || len > size - rva) return NULL;
    *length = len;
    return base + rva;
}

/* UTF-16 to UTF-8, at most max-1 characters; returns the characters written. */
static int to_utf8(const uint8_t *src, int count, char *dst, int max)
{
    int n = 0;
    for (; n < count && n < max - 1; n++) {
        uint32_t c = rd16(src + 2 * n);
        if (c >= 0xd800 && c < 0xdc00 && n + 1 < count && n + 1 < max - 1) {
            c = 0x10000 + ((c - 0xd800) << 10) + (rd16(src + 2 * ++n) - 0xdc00);
        }
        if (c < 0x80) *dst++ = c;
        else if (c < 0x800) { *dst++ = 0xc0 | c >> 6; *dst++ = 0x80 | (c & 0x3f); }
        else if (c < 0x10000) { *dst++ = 0xe0 | c >> 12; *dst++ = 0x80 | (c >> 6 & 0x3f); *dst++ = 0x80 | (c & 0x3f); }
        else { *dst++ = 0xf0 | c >> 18; *dst++ = 0x80 | (c >> 12 & 0x3f); *dst++ = 0x80 | (c >> 6 & 0x3f); *dst++ = 0x80 | (c & 0x3f); }
    }
    *dst = 0;
    return n;
}

intptr_t LoadString(void *module, uint32_t id, char *buffer, int max)
{
    uint32_t len = 0;
    const uint8_t *p = find_resource(module, 6, id / 16 + 1, &len), *end = p + len;
    if (!p || !buffer || max < 1) return 0;
    for (uint32_t i = 0; i < id % 16; i++) {
        if (p + 2 > end) return 0;
        p += 2 + 2 * rd16(p);
    }
    if (p + 2 > end || !rd16(p) || p + 2 + 2 * rd16(p) > end) return 0;
    return to_utf8(p + 2, rd16(p), buffer, max);
}

/* ---- menus: the handle is the menu resource itself ---- */

typedef struct {
    uint32_t cbSize, fMask, fType, fState;
    int32_t wID, hSubMenu, hbmpChecked, hbmpUnchecked, dwItemData;
    WCHAR *dwTypeData;
    uint32_t cch;
    int32_t hbmpItem;
} MENUITEMINFO;

void *LoadMenuW(void *module, uint32_t id)
{
    uint32_t len;
    const uint8_t *p = find_resource(module, 4, id, &len);
    return p && len >= 4 && rd16(p) == 0 ? (void *)p : NULL;
}

/* Walks one level of a menu template from *p; a pop-up's items are searched too. */
static int find_item(const uint8_t **p, uint32_t id, MENUITEMINFO *mii)
{
    for (;;) {
        uint32_t flags = rd16(*p), item = 0;
        *p += 2;
        if (!(flags & 0x10)) { item = rd16(*p); *p += 2; }
        const uint8_t *text = *p;
        uint32_t len = 0;
        while (rd16(*p)) { *p += 2; len++; }
        *p += 2;
        if (flags & 0x10) {
            if (find_item(p, id, mii)) return 1;
        } else if (item == id) {
            if (mii->dwTypeData && mii->cch > 0) {
                uint32_t n = len < mii->cch - 1 ? len : mii->cch - 1;
                memcpy(mii->dwTypeData, text, 2 * n);
                mii->dwTypeData[n] = 0;
            }
            mii->cch = len;
            mii->wID = item;
            return 1;
        }
        if (flags & 0x80) return 0;
    }
}

int GetMenuItemInfoW(void *menu, uint32_t item, int byPosition, MENUITEMINFO *mii)
{
    if (!menu || byPosition || !mii) return 0;
    const uint8_t *p = (const uint8_t *)menu + 4 + rd16((const uint8_t *)menu + 2);
    return find_item(&p, item, mii);
}

/* ---- memory ---- */

void *LocalAlloc(int flags, int bytes) { return flags & 0x40 ? calloc(1, bytes) : malloc(bytes); }
void *LocalFree(void *mem) { free(mem); return NULL; }
void *LocalReAlloc(void *mem, int bytes, int flags) { (void)flags; return realloc(mem, bytes); }

/* ---- the device ---- */

static const char *setting(const char *name, const char *otherwise)
{
    const char *v = getenv(name);
    return v && *v ? v : otherwise;
}

static int dpi(void) { return atoi(setting("COREDLL_DPI", "96")); }

int SystemParametersInfo(uint32_t action, uint32_t size, void *param, uint32_t winIni)
{
    (void)winIni;
    if (action == 257) {
        snprintf(param, size, "%s", setting("COREDLL_PLATFORM", "PocketPC"));
        return 1;
    }
    if (action == 258) {
        const char *oem = setting("COREDLL_OEMINFO", "");
        uint8_t *out = param;
        uint32_t n = 0;
        for (; oem[n] && 2 * n + 3 < size; n++) { out[2 * n] = oem[n]; out[2 * n + 1] = 0; }
        out[2 * n] = out[2 * n + 1] = 0;
        return 1;
    }
    return 0;
}

int GetDeviceCaps(void *hdc, int index)
{
    (void)hdc;
    return index == 88 || index == 90 ? dpi() : 0;
}

int GetSystemMetrics(int index) { return index == 49 || index == 50 ? 16 * dpi() / 96 : 0; }

int SHGetSpecialFolderPath(void *owner, char *path, int folder, int create)
{
    static const struct { int id; const char *path; } folders[] = {
        {0x02, "\\Windows\\Start Menu\\Programs"}, {0x05, "\\My Documents"},
        {0x06, "\\Windows\\Favorites"}, {0x07, "\\Windows\\StartUp"}, {0x08, "\\Windows\\Recent"},
        {0x0B, "\\Windows\\Start Menu"}, {0x14, "\\Windows\\Fonts"}, {0x1A, "\\Application Data"},
        {0x24, "\\Windows"}, {0x26, "\\Program Files"}};
    (void)owner; (void)create;
    for (size_t i = 0; i < sizeof folders / sizeof *folders; i++) {
        if (folders[i].id == folder) {
            strcpy(path, folders[i].path);
            return 1;
        }
    }
    return 0;
}

typedef struct {
    void *hIcon;
    int32_t iIcon;
    uint32_t dwAttributes;
    char szDisplayName[260];
    char szTypeName[80];
} SHFILEINFO;

/* An icon handle under Mono's System.Drawing is a libgdiplus bitmap; this one is blank white. */
uintptr_t SHGetFileInfo(const char *path, uint32_t attributes, SHFILEINFO *info, uint32_t size, uint32_t flags)
{
    static void *gdiplus;
    static uint32_t white[64 * 64];
    (void)attributes; (void)size;
    if (!(flags & 0x10) && access(path, F_OK) != 0) return 0;
    if (flags & 0x100) {
        if (!gdiplus && (gdiplus = dlopen("libgdiplus.so.0", RTLD_LAZY))) {
            int (*startup)(uintptr_t *, const void *, void *) = dlsym(gdiplus, "GdiplusStartup");
            struct { uint32_t version; void *callback; int noThread, noCodecs; } input = {1, NULL, 0, 0};
            uintptr_t token;
            if (startup) startup(&token, &input, NULL);
            memset(white, 0xff, sizeof white);
        }
        int (*create)(int, int, int, int, void *, void **) = gdiplus ? dlsym(gdiplus, "GdipCreateBitmapFromScan0") : NULL;
        int (*clone)(void *, void **) = gdiplus ? dlsym(gdiplus, "GdipCloneImage") : NULL;
        int (*dispose)(void *) = gdiplus ? dlsym(gdiplus, "GdipDisposeImage") : NULL;
        int px = (flags & 1 ? 16 : 32) * dpi() / 96;
        void *shared = NULL;
        if (!create || !clone || !dispose || px > 64 || create(px, px, 4 * px, 0x26200a, white, &shared) != 0) { errno = ENOMEM; return 0; }
        int failed = clone(shared, &info->hIcon);
        dispose(shared);
        if (failed) { errno = ENOMEM; return 0; }
    }
    return 1;
}
