/* Stand-in for Windows' user32.dll: only the calls that the program makes.
   - SystemParametersInfo(SPI_SETDESKWALLPAPER) sets every monitor's wallpaper in the wallpaper
     record (wallstore.c) and, with SPIF_UPDATEINIFILE, the Wallpaper value under
     HKCU\Control Panel\Desktop in Mono's registry files, where Windows keeps it.
   - GetSystemMetrics(SM_REMOTESESSION) is non-zero when SESSIONNAME starts with "RDP-", as
     Windows sets it in a remote session.
   - RegisterHotKey and UnregisterHotKey grab the key on the X root window; a thread reading that
     connection posts WM_HOTKEY to the window through Mono's _SWF_PostMessageAtom message. */
#include <errno.h>
#include <poll.h>
#include <pthread.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <X11/Xlib.h>
#include <X11/keysym.h>
#include "wallstore.h"

#define SPI_SETDESKWALLPAPER 20
#define SPIF_UPDATEINIFILE 1
#define SM_REMOTESESSION 0x1000
#define WM_HOTKEY 0x0312

/* ---- Wallpaper ---- */

static void make_dirs(char *path)
{
    for (char *p = path + 1; *p; p++)
        if (*p == '/') { *p = 0; mkdir(path, 0755); *p = '/'; }
    mkdir(path, 0755);
}

static char *read_file(const char *file)
{
    FILE *f = fopen(file, "r");
    if (!f) return NULL;
    fseek(f, 0, SEEK_END);
    long size = ftell(f);
    rewind(f);
    char *text = calloc(size + 1, 1);
    fread(text, 1, size, f);
    fclose(f);
    return text;
}

/* Mono keeps a key's values in values.xml in a folder named after the key, lower-cased; the
   other values of the key are kept as they are. */
static void set_registry_wallpaper(const char *path)
{
    char dir[WS_MAX_PATH], file[WS_MAX_PATH + 16];
    const char *home = getenv("HOME");
    snprintf(dir, sizeof dir, "%s/.mono/registry/CurrentUser/control panel/desktop", home ? home : ".");
    make_dirs(dir);
    snprintf(file, sizeof file, "%s/values.xml", dir);

    char *old = read_file(file);
    if (!old) old = strdup("<values>\n</values>\n");
    char *start = strstr(old, "<value name=\"Wallpaper\"");
    if (start) {
        char *end = strstr(start, "</value>");
        if (end) memmove(start, end + 8, strlen(end + 8) + 1);
    }
    char *close = strstr(old, "</values>");
    if (!close) close = old + strlen(old);

    FILE *f = fopen(file, "w");
    if (!f) { free(old); return; }
    fwrite(old, 1, close - old, f);
    fputs("<value name=\"Wallpaper\"\ntype=\"string\">", f);
    for (const char *c = path; *c; c++) {
        switch (*c) {
        case '&': fputs("&amp;", f); break;
        case '<': fputs("&lt;", f); break;
        case '>': fputs("&gt;", f); break;
        case '"': fputs("&quot;", f); break;
        default: fputc(*c, f);
        }
    }
    fputs("</value>\n", f);
    fputs(*close ? close : "</values>\n", f);
    fclose(f);
    free(old);
}

int SystemParametersInfo(int action, int param, const char *value, int winIni)
{
    ws_monitor all[WS_MAX_MONITORS];
    ws_store store;
    if (action != SPI_SETDESKWALLPAPER) return 0;
    if (!value) value = "";
    ws_load(&store);
    int n = ws_monitors(all);
    for (int i = 0; i < n; i++) ws_set(&store, all[i].id, value);
    ws_save(&store);
    if (winIni & SPIF_UPDATEINIFILE) set_registry_wallpaper(value);
    return 1;
}

int GetSystemMetrics(int index)
{
    const char *session = getenv("SESSIONNAME");
    if (index == SM_REMOTESESSION) return session && strncmp(session, "RDP-", 4) == 0;
    return 0;
}

/* ---- Hotkeys ---- */

typedef struct {
    unsigned long hwnd;
    int id;
    KeyCode code;
    unsigned mods;  /* X modifier mask */
    unsigned vkmods; /* what WM_HOTKEY's lParam carries: modifiers low, virtual key high */
} hotkey;

static hotkey hotkeys[64];
static int hotkey_count;
static Display *hk_display;
static Atom post_atom;
static pthread_mutex_t hk_lock = PTHREAD_MUTEX_INITIALIZER;
static int grab_failed;

/* Lock and NumLock (Mod2) are grabbed too, so that a hotkey works whichever of them is on. */
static const unsigned lock_masks[] = {0, LockMask, Mod2Mask, LockMask | Mod2Mask};

static KeySym vk_to_keysym(unsigned vk)
{
    if (vk >= 'A' && vk <= 'Z') return XK_a + (vk - 'A');
    if (vk >= '0' && vk <= '9') return XK_0 + (vk - '0');
    if (vk >= 0x70 && vk <= 0x87) return XK_F1 + (vk - 0x70);
    if (vk >= 0x60 && vk <= 0x69) return XK_KP_0 + (vk - 0x60);
    switch (vk) {
    case 0x08: return XK_BackSpace;
    case 0x09: return XK_Tab;
    case 0x0D: return XK_Return;
    case 0x1B: return XK_Escape;
    case 0x20: return XK_space;
    case 0x21: return XK_Prior;
    case 0x22: return XK_Next;
    case 0x23: return XK_End;
    case 0x24: return XK_Home;
    case 0x25: return XK_Left;
    case 0x26: return XK_Up;
    case 0x27: return XK_Right;
    case 0x28: return XK_Down;
    case 0x2D: return XK_Insert;
    case 0x2E: return XK_Delete;
    }
    return NoSymbol;
}

/* MOD_ALT 1, MOD_CONTROL 2, MOD_SHIFT 4, MOD_WIN 8. */
static unsigned x_mods(unsigned mods)
{
    return (mods & 1 ? Mod1Mask : 0) | (mods & 2 ? ControlMask : 0) |
           (mods & 4 ? ShiftMask : 0) | (mods & 8 ? Mod4Mask : 0);
}

static void post_hotkey(const hotkey *h)
{
    XEvent ev;
    memset(&ev, 0, sizeof ev);
    ev.xclient.type = ClientMessage;
    ev.xclient.window = h->hwnd;
    ev.xclient.message_type = post_atom;
    ev.xclient.format = 32;
    ev.xclient.data.l[0] = h->hwnd;
    ev.xclient.data.l[1] = WM_HOTKEY;
    ev.xclient.data.l[2] = h->id;
    ev.xclient.data.l[3] = h->vkmods;
    XSendEvent(hk_display, h->hwnd, False, NoEventMask, &ev);
    XFlush(hk_display);
}

/* Reads the grabbing connection; the lock keeps it apart from RegisterHotKey's calls. */
static void *hotkey_thread(void *unused)
{
    for (;;) {
        struct pollfd p = {ConnectionNumber(hk_display), POLLIN, 0};
        poll(&p, 1, 200);
        pthread_mutex_lock(&hk_lock);
        while (XPending(hk_display)) {
            XEvent ev;
            XNextEvent(hk_display, &ev);
            if (ev.type != KeyPress) continue;
            unsigned state = ev.xkey.state & (ShiftMask | ControlMask | Mod1Mask | Mod4Mask);
            for (int i = 0; i < hotkey_count; i++)
                if (hotkeys[i].code == ev.xkey.keycode && hotkeys[i].mods == state) { post_hotkey(&hotkeys[i]); break; }
        }
        pthread_mutex_unlock(&hk_lock);
    }
    return NULL;
}

static int on_grab_error(Display *d, XErrorEvent *e)
{
    grab_failed = 1;
    return 0;
}

static int open_hotkey_display(void)
{
    if (hk_display) return 1;
    hk_display = XOpenDisplay(NULL);
    if (!hk_display) return 0;
    post_atom = XInternAtom(hk_display, "_SWF_PostMessageAtom", False);
    pthread_t thread;
    pthread_create(&thread, NULL, hotkey_thread, NULL);
    pthread_detach(thread);
    return 1;
}

static void grab(const hotkey *h, int on)
{
    Window root = DefaultRootWindow(hk_display);
    for (int i = 0; i < 4; i++) {
        if (on) XGrabKey(hk_display, h->code, h->mods | lock_masks[i], root, False, GrabModeAsync, GrabModeAsync);
        else XUngrabKey(hk_display, h->code, h->mods | lock_masks[i], root);
    }
}

/* Fails, as on Windows, when the key has no equivalent here or another client holds the
   combination. */
int RegisterHotKey(unsigned long hwnd, int id, unsigned mods, unsigned vk)
{
    KeySym sym = vk_to_keysym(vk);
    if (sym == NoSymbol || hotkey_count == 64) return 0;
    pthread_mutex_lock(&hk_lock);
    int ok = open_hotkey_display();
    if (ok) {
        hotkey h = {hwnd, id, XKeysymToKeycode(hk_display, sym), x_mods(mods), (mods & 0xF) | (vk << 16)};
        grab_failed = 0;
        int (*previous)(Display *, XErrorEvent *) = XSetErrorHandler(on_grab_error);
        grab(&h, 1);
        XSync(hk_display, False);
        XSetErrorHandler(previous);
        ok = h.code && !grab_failed;
        if (ok) hotkeys[hotkey_count++] = h;
        else grab(&h, 0);
        XFlush(hk_display);
    }
    pthread_mutex_unlock(&hk_lock);
    return ok;
}

int UnregisterHotKey(unsigned long hwnd, int id)
{
    int found = 0;
    pthread_mutex_lock(&hk_lock);
    for (int i = 0; i < hotkey_count; i++) {
        if (hotkeys[i].hwnd != hwnd || hotkeys[i].id != id) continue;
        grab(&hotkeys[i], 0);
        XFlush(hk_display);
        hotkeys[i] = hotkeys[--hotkey_count];
        found = 1;
        break;
    }
    pthread_mutex_unlock(&hk_lock);
    return found;
}
