/* Part of the Windows stand-ins: the wallpaper record that wallstore.h describes. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <X11/Xlib.h>
#include <X11/extensions/Xinerama.h>
#include "wallstore.h"

/* Device paths shaped like Windows' MONITORID strings, one per X screen, in Xinerama's order.
   The connection stays open for the process: the X server refuses some of a quick run of new
   connections, and each call here would otherwise open one. */
int ws_monitors(ws_monitor *out)
{
    static Display *dpy;
    if (!dpy) dpy = XOpenDisplay(NULL);
    if (!dpy) return 0;
    int n = 0, count = 0;
    XineramaScreenInfo *screens = XineramaIsActive(dpy) ? XineramaQueryScreens(dpy, &n) : NULL;
    if (screens) {
        for (int i = 0; i < n && i < WS_MAX_MONITORS; i++, count++) {
            snprintf(out[i].id, sizeof out[i].id, "\\\\?\\DISPLAY#XINERAMA#%d", screens[i].screen_number);
            out[i].left = screens[i].x_org;
            out[i].top = screens[i].y_org;
            out[i].right = screens[i].x_org + screens[i].width;
            out[i].bottom = screens[i].y_org + screens[i].height;
        }
        XFree(screens);
    } else {
        int s = DefaultScreen(dpy);
        snprintf(out[0].id, sizeof out[0].id, "\\\\?\\DISPLAY#SCREEN#%d", s);
        out[0].left = out[0].top = 0;
        out[0].right = DisplayWidth(dpy, s);
        out[0].bottom = DisplayHeight(dpy, s);
        count = 1;
    }
    return count;
}

/* Windows compares monitor ids without regard to case. */
int ws_find_monitor(const char *id, ws_monitor *out)
{
    ws_monitor all[WS_MAX_MONITORS];
    int n = ws_monitors(all);
    for (int i = 0; i < n; i++)
        if (strcasecmp(all[i].id, id) == 0) { *out = all[i]; return 1; }
    return 0;
}

static void store_path(char *buf, size_t size)
{
    const char *home = getenv("HOME");
    snprintf(buf, size, "%s/.wallpaper-standin", home ? home : ".");
}

/* The file: a "position N" line, then one "monitor id<TAB>image path" line per monitor.
   Fill (4) is Windows' default position. */
void ws_load(ws_store *s)
{
    char file[WS_MAX_PATH], line[WS_MAX_PATH + 80];
    memset(s, 0, sizeof *s);
    s->position = 4;
    store_path(file, sizeof file);
    FILE *f = fopen(file, "r");
    if (!f) return;
    while (fgets(line, sizeof line, f)) {
        line[strcspn(line, "\n")] = 0;
        char *tab = strchr(line, '\t');
        if (strncmp(line, "position ", 9) == 0) s->position = atoi(line + 9);
        else if (tab) { *tab = 0; ws_set(s, line, tab + 1); }
    }
    fclose(f);
}

void ws_save(const ws_store *s)
{
    char file[WS_MAX_PATH];
    store_path(file, sizeof file);
    FILE *f = fopen(file, "w");
    if (!f) return;
    fprintf(f, "position %d\n", s->position);
    for (int i = 0; i < s->count; i++) fprintf(f, "%s\t%s\n", s->ids[i], s->paths[i]);
    fclose(f);
}

const char *ws_get(const ws_store *s, const char *id)
{
    for (int i = 0; i < s->count; i++)
        if (strcasecmp(s->ids[i], id) == 0) return s->paths[i];
    return "";
}

void ws_set(ws_store *s, const char *id, const char *path)
{
    int i = 0;
    while (i < s->count && strcasecmp(s->ids[i], id) != 0) i++;
    if (i == WS_MAX_MONITORS) return;
    if (i == s->count) s->count++;
    snprintf(s->ids[i], sizeof s->ids[i], "%s", id);
    snprintf(s->paths[i], sizeof s->paths[i], "%s", path);
}
