/* Stand-in for Windows' ole32.dll and for the shell's wallpaper object that it creates. Linux has
   no COM and no shell, so CoCreateInstance knows one class, DesktopWallpaper
   (CLSID C2CF3110-460E-4FC1-B9D0-8A1C0C9CC4BD), whose IDesktopWallpaper methods that the program
   calls work on the X display's monitors and the record in wallstore.c; the others answer
   E_NOTIMPL. */
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include "wallstore.h"
#include "wide.h"

typedef int32_t HRESULT;
typedef struct { uint32_t d1; uint16_t d2, d3; uint8_t d4[8]; } GUID;
typedef struct { int32_t left, top, right, bottom; } RECT;

#define S_OK 0
#define E_NOTIMPL ((HRESULT)0x80004001)
#define E_NOINTERFACE ((HRESULT)0x80004002)
#define E_POINTER ((HRESULT)0x80004003)
#define E_INVALIDARG ((HRESULT)0x80070057)
#define REGDB_E_CLASSNOTREG ((HRESULT)0x80040154)

static const GUID CLSID_DesktopWallpaper = {0xC2CF3110, 0x460E, 0x4FC1, {0xB9, 0xD0, 0x8A, 0x1C, 0x0C, 0x9C, 0xC4, 0xBD}};
static const GUID IID_IDesktopWallpaper = {0xB92B56A9, 0x8B55, 0x4E14, {0x9A, 0x89, 0x01, 0x99, 0xBB, 0xB6, 0xF9, 0x3B}};
static const GUID IID_IUnknown = {0x00000000, 0x0000, 0x0000, {0xC0, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x46}};

typedef struct {
    void **vtbl;
    int refs;
} Wallpaper;

static HRESULT QueryInterface(Wallpaper *self, const GUID *iid, void **out)
{
    if (!out) return E_POINTER;
    if (memcmp(iid, &IID_IUnknown, sizeof(GUID)) && memcmp(iid, &IID_IDesktopWallpaper, sizeof(GUID))) {
        *out = NULL;
        return E_NOINTERFACE;
    }
    self->refs++;
    *out = self;
    return S_OK;
}

static uint32_t AddRef(Wallpaper *self) { return ++self->refs; }

static uint32_t Release(Wallpaper *self)
{
    int refs = --self->refs;
    if (refs == 0) free(self);
    return refs;
}

/* A NULL monitor id sets every monitor, as on Windows. */
static HRESULT SetWallpaper(Wallpaper *self, const uint16_t *monitor, const uint16_t *wallpaper)
{
    ws_monitor all[WS_MAX_MONITORS], one;
    ws_store store;
    if (!wallpaper) return E_POINTER;
    char *path = utf16_to_utf8(wallpaper), *id = monitor ? utf16_to_utf8(monitor) : NULL;
    HRESULT hr = S_OK;
    ws_load(&store);
    if (!id) {
        int n = ws_monitors(all);
        for (int i = 0; i < n; i++) ws_set(&store, all[i].id, path);
    } else if (ws_find_monitor(id, &one)) {
        ws_set(&store, one.id, path);
    } else {
        hr = E_INVALIDARG;
    }
    if (hr == S_OK) ws_save(&store);
    free(path);
    free(id);
    return hr;
}

static HRESULT GetWallpaper(Wallpaper *self, const uint16_t *monitor, uint16_t **wallpaper)
{
    ws_monitor one;
    ws_store store;
    if (!monitor || !wallpaper) return E_POINTER;
    char *id = utf16_to_utf8(monitor);
    int found = ws_find_monitor(id, &one);
    free(id);
    if (!found) return E_INVALIDARG;
    ws_load(&store);
    *wallpaper = utf8_to_utf16(ws_get(&store, one.id));
    return S_OK;
}

static HRESULT GetMonitorDevicePathAt(Wallpaper *self, uint32_t index, uint16_t **path)
{
    ws_monitor all[WS_MAX_MONITORS];
    if (!path) return E_POINTER;
    if (index >= (uint32_t)ws_monitors(all)) return E_INVALIDARG;
    *path = utf8_to_utf16(all[index].id);
    return S_OK;
}

static HRESULT GetMonitorDevicePathCount(Wallpaper *self, uint32_t *count)
{
    ws_monitor all[WS_MAX_MONITORS];
    if (!count) return E_POINTER;
    *count = ws_monitors(all);
    return S_OK;
}

static HRESULT GetMonitorRECT(Wallpaper *self, const uint16_t *monitor, RECT *rect)
{
    ws_monitor one;
    if (!monitor || !rect) return E_POINTER;
    char *id = utf16_to_utf8(monitor);
    int found = ws_find_monitor(id, &one);
    free(id);
    if (!found) return E_INVALIDARG;
    rect->left = one.left;
    rect->top = one.top;
    rect->right = one.right;
    rect->bottom = one.bottom;
    return S_OK;
}

/* DESKTOP_WALLPAPER_POSITION runs from Center (0) to Span (5). */
static HRESULT SetPosition(Wallpaper *self, int position)
{
    ws_store store;
    if (position < 0 || position > 5) return E_INVALIDARG;
    ws_load(&store);
    store.position = position;
    ws_save(&store);
    return S_OK;
}

static HRESULT NotImplemented(void) { return E_NOTIMPL; }

/* IUnknown, then IDesktopWallpaper in shobjidl.h's order: SetWallpaper, GetWallpaper,
   GetMonitorDevicePathAt, GetMonitorDevicePathCount, GetMonitorRECT, SetBackgroundColor,
   GetBackgroundColor, SetPosition, GetPosition, SetSlideshow, GetSlideshow, SetSlideshowOptions,
   GetSlideshowOptions, AdvanceSlideshow, GetStatus, Enable. */
static void *WallpaperVtbl[] = {
    QueryInterface, AddRef, Release,
    SetWallpaper, GetWallpaper, GetMonitorDevicePathAt, GetMonitorDevicePathCount, GetMonitorRECT,
    NotImplemented, NotImplemented, SetPosition, NotImplemented,
    NotImplemented, NotImplemented, NotImplemented, NotImplemented, NotImplemented, NotImplemented, NotImplemented,
};

HRESULT CoCreateInstance(const GUID *clsid, void *outer, uint32_t context, const GUID *iid, void **out)
{
    if (!out) return E_POINTER;
    *out = NULL;
    if (memcmp(clsid, &CLSID_DesktopWallpaper, sizeof(GUID))) return REGDB_E_CLASSNOTREG;
    Wallpaper *obj = calloc(1, sizeof *obj);
    obj->vtbl = WallpaperVtbl;
    obj->refs = 1;
    HRESULT hr = QueryInterface(obj, iid, out);
    Release(obj);
    return hr;
}
