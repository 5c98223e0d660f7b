/* Stands in for the cursor and click calls of Windows' user32.dll (SetCursorPos, GetCursorPos, mouse_event
   with a left press or release), built to libuser32.so, which Mono loads for DllImport("user32.dll"). Each
   call goes to the X display ($DISPLAY) as XTest input, so a click reaches the window under the cursor as a
   real one does. libX11.so.6 and libXtst.so.6 are opened at run time; no X headers are needed to build. */
#include <dlfcn.h>
#include <stddef.h>
#include <stdint.h>

typedef struct _XDisplay Display;
typedef unsigned long XID;

#define MOUSEEVENTF_LEFTDOWN 0x0002
#define MOUSEEVENTF_LEFTUP 0x0004

typedef struct { int32_t x, y; } POINT;

static Display *display;
static XID (*pXDefaultRootWindow)(Display *);
static int (*pXQueryPointer)(Display *, XID, XID *, XID *, int *, int *, int *, int *, unsigned int *);
static int (*pXSync)(Display *, int);
static int (*pXTestFakeMotionEvent)(Display *, int, int, int, unsigned long);
static int (*pXTestFakeButtonEvent)(Display *, unsigned int, int, unsigned long);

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
