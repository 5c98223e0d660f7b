/* Stands in for the cursor, click and hotkey calls of Windows' user32.dll (SetCursorPos, GetCursorPos,
   mouse_event with a left press or release, RegisterHotKey and UnregisterHotKey), built to libuser32.so, which
   Mono loads for DllImport("user32.dll"). Each call goes to the X display ($DISPLAY): the cursor and clicks as
   XTest input, so a click reaches the window under the cursor as a real one does; a hotkey as a grab of that
   key combination on the root window, refused when another client holds it. libX11.so.6 and libXtst.so.6 are
   opened at run time; no X headers are needed to build. */
#include <dlfcn.h>
#include <stddef.h>
#include <stdint.h>

typedef struct _XDisplay Display;
typedef unsigned long XID;

#define MOUSEEVENTF_LEFTDOWN 0x0002
#define MOUSEEVENTF_LEFTUP 0x0004
#define MOD_ALT 0x0001
#define MOD_CONTROL 0x0002
#define MOD_SHIFT 0x0004
#define MOD_WIN 0x0008

typedef struct { int32_t x, y; } POINT;

static Display *display;
static XID (*pXDefaultRootWindow)(Display *);
static int (*pXQueryPointer)(Display *, XID, XID *, XID *, int *, int *, int *, int *, unsigned int *);
static int (*pXSync)(Display *, int);
static int (*pXTestFakeMotionEvent)(Display *, int, int, int, unsigned long);
static int (*pXTestFakeButtonEvent)(Display *, unsigned int, int, unsigned long);
static unsigned char (*pXKeysymToKeycode)(Display *, XID);
static int (*pXGrabKey)(Display *, int, unsigned int, XID, int, int, int);
static int (*pXUngrabKey)(Display *, int, unsigned int, XID);
static void *(*pXSetErrorHandler)(void *);

/* The registered hotkeys: the X key code and modifier mask grabbed for each window and id. */
static struct { void *hWnd; int id, keycode; unsigned int mask; } hotkeys[64];
static int hotkeyCount, grabFailed;

/* The X connection, opened on first use; NULL when there is no display. */
static Display *X(void)
{
    if (!display) {
        void *x11 = dlopen("libX11.so.6", RTLD_NOW), *xtst = dlopen("libXtst.so.6", RTLD_NOW);
        if (!x11 || !xtst) return NULL;
        Display *(*pXOpenDisplay)(const char *) = (Display *(*)(const char *))dlsym(x11, "XOpenDisplay");
        *(void **)&pXDefaultRootWindow = dlsym(x11, "XDefaultRootWindow");
        *(void **)&pXQueryPointer = dlsym(x11, "XQueryPointer");
        *(void **)&pXSync = dlsym(x11, "XSync");
        *(void **)&pXTestFakeMotionEvent = dlsym(xtst, "XTestFakeMotionEvent");
        *(void **)&pXTestFakeButtonEvent = dlsym(xtst, "XTestFakeButtonEvent");
        *(void **)&pXKeysymToKeycode = dlsym(x11, "XKeysymToKeycode");
        *(void **)&pXGrabKey = dlsym(x11, "XGrabKey");
        *(void **)&pXUngrabKey = dlsym(x11, "XUngrabKey");
        *(void **)&pXSetErrorHandler = dlsym(x11, "XSetErrorHandler");
        display = pXOpenDisplay(NULL);
    }
    return display;
}

int SetCursorPos(int x, int y)
{
    Display *d = X();
    if (!d) return 0;
    pXTestFakeMotionEvent(d, -1, x, y, 0);
    pXSync(d, 0);
    return 1;
}

int GetCursorPos(POINT *point)
{
    Display *d = X();
    XID root, child;
    int rootX, rootY, winX, winY;
    unsigned int mask;
    if (!d || !pXQueryPointer(d, pXDefaultRootWindow(d), &root, &child, &rootX, &rootY, &winX, &winY, &mask))
        return 0;
    point->x = rootX;
    point->y = rootY;
    return 1;
}

void mouse_event(uint32_t flags, uint32_t dx, uint32_t dy, uint32_t data, uintptr_t extraInfo)
{
    Display *d = X();
    if (!d) return;
    if (flags & MOUSEEVENTF_LEFTDOWN) pXTestFakeButtonEvent(d, 1, 1, 0);
    if (flags & MOUSEEVENTF_LEFTUP) pXTestFakeButtonEvent(d, 1, 0, 0);
    pXSync(d, 0);
}

static int OnGrabError(Display *d, void *event)
{
    grabFailed = 1;
    return 0;
}

/* Grabs the key (a letter or digit virtual-key code) with the MOD_ modifiers on the root window. */
int RegisterHotKey(void *hWnd, int id, uint32_t modifiers, uint32_t vk)
{
    Display *d = X();
    int i, keycode;
    if (!d || hotkeyCount == 64) return 0;
    for (i = 0; i < hotkeyCount; i++)
        if (hotkeys[i].hWnd == hWnd && hotkeys[i].id == id) return 0;
    keycode = pXKeysymToKeycode(d, vk >= 'A' && vk <= 'Z' ? vk + 'a' - 'A' : vk);
    if (!keycode) return 0;
    unsigned int mask = (modifiers & MOD_SHIFT ? 1 : 0) | (modifiers & MOD_CONTROL ? 4 : 0)
        | (modifiers & MOD_ALT ? 8 : 0) | (modifiers & MOD_WIN ? 64 : 0);
    void *previous = pXSetErrorHandler((void *)OnGrabError);
    grabFailed = 0;
    pXGrabKey(d, keycode, mask, pXDefaultRootWindow(d), 1, 1, 1);
    pXSync(d, 0);
    pXSetErrorHandler(previous);
    if (grabFailed) return 0;
    hotkeys[hotkeyCount].hWnd = hWnd;
    hotkeys[hotkeyCount].id = id;
    hotkeys[hotkeyCount].keycode = keycode;
    hotkeys[hotkeyCount++].mask = mask;
    return 1;
}

int UnregisterHotKey(void *hWnd, int id)
{
    Display *d = X();
    int i;
    for (i = 0; d && i < hotkeyCount; i++)
        if (hotkeys[i].hWnd == hWnd && hotkeys[i].id == id) {
            pXUngrabKey(d, hotkeys[i].keycode, hotkeys[i].mask, pXDefaultRootWindow(d));
            pXSync(d, 0);
            hotkeys[i] = hotkeys[--hotkeyCount];
            return 1;
        }
    return 0;
}
