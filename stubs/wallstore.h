/* The stand-ins' record of the desktop wallpapers, shared by libole32 (IDesktopWallpaper) and
   libuser32 (SystemParametersInfo): the monitors are the X display's Xinerama screens, else the
   whole screen, and each monitor's wallpaper and the position are kept in ~/.wallpaper-standin,
   so that they last from one run to the next as they do on Windows. */
#ifndef WALLSTORE_H
#define WALLSTORE_H

#define WS_MAX_MONITORS 16
#define WS_MAX_PATH 1024

typedef struct {
    char id[64];
    int left, top, right, bottom;
} ws_monitor;

typedef struct {
    int position;
    int count;
    char ids[WS_MAX_MONITORS][64];
    char paths[WS_MAX_MONITORS][WS_MAX_PATH];
} ws_store;

int ws_monitors(ws_monitor *out);
int ws_find_monitor(const char *id, ws_monitor *out);
void ws_load(ws_store *s);
void ws_save(const ws_store *s);
const char *ws_get(const ws_store *s, const char *id);
void ws_set(ws_store *s, const char *id, const char *path);

#endif
