/*
 * Stand-in for the Windows API entry points (user32.dll, kernel32.dll, gdi32.dll, ole32.dll)
 * that NumberInCircle declares and calls. Mono reaches this library through the dllmap
 * entries of bin/mono.config (see Makefile), handed to it as MONO_CONFIG.
 * It answers as a Windows desktop with one 96-DPI screen (the X screen's size) and no
 * other windows: window look-ups find nothing, hooks are kept but never called (no
 * Windows input arrives here), setters succeed (those naming no window or thread fail, as on Windows).
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <fcntl.h>
#include <stdint.h>
#include <string.h>
#include <strings.h>
#include <unistd.h>
#include <sys/syscall.h>

typedef int BOOL;

/* ---- the screen: the X display's size, 1024x768 without a display ---- */

static int screen_w, screen_h;

static void screen_size(void)
{
    void *x11, *dpy;
    void *(*open_display)(const char *);
    int (*default_screen)(void *), (*width)(void *, int), (*height)(void *, int), (*close_display)(void *);

    if (screen_h)
        return;
    screen_w = 1024;
    screen_h = 768;
    if (!(x11 = dlopen("libX11.so.6", RTLD_LAZY)))
        return;
    open_display = (void *(*)(const char *))dlsym(x11, "XOpenDisplay");
    default_screen = (int (*)(void *))dlsym(x11, "XDefaultScreen");
    width = (int (*)(void *, int))dlsym(x11, "XDisplayWidth");
    height = (int (*)(void *, int))dlsym(x11, "XDisplayHeight");
    close_display = (int (*)(void *))dlsym(x11, "XCloseDisplay");
    if (open_display && default_screen && width && height && close_display && (dpy = open_display(NULL))) {
        screen_w = width(dpy, default_screen(dpy));
        screen_h = height(dpy, default_screen(dpy));
        close_display(dpy);
    }
}

/* ---- gdi32 ---- */

enum { HORZRES = 8, VERTRES = 10, LOGPIXELSX = 88, LOGPIXELSY = 90, DESKTOPVERTRES = 117, DESKTOPHORZRES = 118 };

int GetDeviceCaps(void *hdc, int index)
{
    if (!hdc)
        return 0;
    screen_size();
    switch (index) {
    case HORZRES: case DESKTOPHORZRES: return screen_w;
    case VERTRES: case DESKTOPVERTRES: return screen_h;   /* no DPI scaling: logical = physical */
    case LOGPIXELSX: case LOGPIXELSY: return 96;
    default: return 0;
    }
}

/* ---- kernel32 ---- */

uint32_t GetCurrentThreadId(void)
{
    return (uint32_t)syscall(SYS_gettid);
}

/* The name of the running program: the executable, or under Mono the first .exe on its command line. */
static int is_program(const char *name)
{
    char buf[8192], *arg, *base;
    ssize_t n;
    int fd;

    if ((n = readlink("/proc/self/exe", buf, sizeof buf - 1)) > 0) {
        buf[n] = 0;
        base = strrchr(buf, '/');
        if (strcasecmp(base ? base + 1 : buf, name) == 0)
            return 1;
    }
    if ((fd = open("/proc/self/cmdline", O_RDONLY)) < 0)
        return 0;
    n = read(fd, buf, sizeof buf - 1);
    close(fd);
    if (n <= 0)
        return 0;
    buf[n] = 0;
    for (arg = buf; arg < buf + n; arg += strlen(arg) + 1) {
        size_t len = strlen(arg);
        if (len > 4 && strcasecmp(arg + len - 4, ".exe") == 0) {
            base = strrchr(arg, '/');
            return strcasecmp(base ? base + 1 : arg, name) == 0;
        }
    }
    return 0;
}

/* The program's own module (NULL or its file name) or an already loaded library; no reference is kept. */
void *GetModuleHandleA(const char *name)
{
    void *h;

    if (!name || is_program(name))
        return dlopen(NULL, RTLD_LAZY);
    if ((h = dlopen(name, RTLD_LAZY | RTLD_NOLOAD)))
        dlclose(h);
    return h;
}

/* ---- user32: windows (there are none but the program's own, which this library does not see) ---- */

void *FindWindow(const char *class_name, const char *window_name)
{
    (void)class_name; (void)window_name;
    return NULL;
}

void *GetForegroundWindow(void)
{
    return NULL;
}

int GetClassNameA(void *hwnd, char *buf, int size)
{
    (void)hwnd;
    if (buf && size > 0)
        buf[0] = 0;
    return 0;
}

uint32_t GetWindowThreadProcessId(void *hwnd, uint32_t *pid)
{
    (void)hwnd;
    if (pid)
        *pid = 0;
    return 0;
}

BOOL SetForegroundWindow(void *hwnd)
{
    return hwnd != NULL;
}

BOOL AllowSetForegroundWindow(uint32_t pid)
{
    (void)pid;
    return 1;
}

BOOL AttachThreadInput(uint32_t attach, uint32_t attach_to, BOOL on)
{
    (void)on;
    return attach && attach_to && attach != attach_to;
}

enum { SPI_GETFOREGROUNDLOCKTIMEOUT = 0x2000, SPI_SETFOREGROUNDLOCKTIMEOUT = 0x2001 };
static uint32_t foreground_lock_timeout = 200000;   /* Windows' default, in ms */

BOOL SystemParametersInfoA(uint32_t action, uint32_t param, void *pv, uint32_t winini)
{
    (void)param; (void)winini;
    switch (action) {
    case SPI_GETFOREGROUNDLOCKTIMEOUT:
        if (!pv)
            return 0;
        *(uint32_t *)pv = foreground_lock_timeout;
        return 1;
    case SPI_SETFOREGROUNDLOCKTIMEOUT:   /* as on Windows, the value itself comes in pvParam */
        foreground_lock_timeout = (uint32_t)(uintptr_t)pv;
        return 1;
    default:
        return 0;
    }
}

/* ---- user32: hooks ---- */

#define MAX_HOOKS 16
static struct { int id; void *proc; } hooks[MAX_HOOKS];

int SetWindowsHookEx(int id, void *proc, void *hmod, uint32_t thread_id)
{
    int i;
    (void)hmod; (void)thread_id;
    if (id < -1 || id > 14 || !proc)
        return 0;
    for (i = 0; i < MAX_HOOKS; i++)
        if (!hooks[i].proc) {
            hooks[i].id = id;
            hooks[i].proc = proc;
            return i + 1;
        }
    return 0;
}

BOOL UnhookWindowsHookEx(void *hhk)
{
    uintptr_t i = (uintptr_t)hhk;
    if (i < 1 || i > MAX_HOOKS || !hooks[i - 1].proc)
        return 0;
    hooks[i - 1].proc = NULL;
    return 1;
}

int CallNextHookEx(void *hhk, int code, int wparam, void *lparam)
{
    (void)hhk; (void)code; (void)wparam; (void)lparam;
    return 0;   /* no other hook in the chain */
}

/* ---- ole32 ---- */

/* No COM calls run between apartments here, so a message filter would never be consulted: none is kept,
   and none was registered before. (Holding a reference would leak: Mono does not copy an interface
   passed ByRef back to the caller, so the old filter handed back could never be released.) */
int CoRegisterMessageFilter(void *new_filter, void **old_filter)
{
    (void)new_filter;
    if (old_filter)
        *old_filter = NULL;
    return 0;   /* S_OK */
}
