/* Stand-in for user32.dll, which Windows alone has: the window calls that enumWindowManaged and
   SC_APIs declare, answered by the X server of the current DISPLAY. A window handle is the X
   window id; top-level windows are the children of the root window. Pixels are read from
   TrueColor visuals. */
#include <X11/Xlib.h>
#include <X11/Xutil.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>

typedef int (*EnumProc)(intptr_t hWnd, int lParam);
typedef struct { int left, top, right, bottom; } RECT;

/* libgdiplus: the HDC that Mono hands over is the GpGraphics itself. */
int GdipGetDC(void *graphics, void **hdc);
int GdipReleaseDC(void *graphics, void *hdc);
int GdipCreateBitmapFromScan0(int width, int height, int stride, int format, void *scan0, void **bitmap);
int GdipDrawImageI(void *graphics, void *image, int x, int y);
int GdipDisposeImage(void *image);
#define PixelFormat32bppRGB 0x00022009

static Display *dpy;
static XErrorHandler saved;
static int depth; /* calls under way: the enumerations call back into the others */

/* A window may be gone by the time it is asked about: its X errors are ignored, not fatal. */
static int ignore_error(Display *d, XErrorEvent *e) { return 0; }

static int begin(void)
{
    if (!dpy && !(dpy = XOpenDisplay(NULL)))
        return 0;
    if (!depth++)
        saved = XSetErrorHandler(ignore_error);
    return 1;
}

static void end(void)
{
    XSync(dpy, False);
    if (!--depth)
        XSetErrorHandler(saved);
}

static int copy_text(char *buf, const char *text, int cch)
{
    int n = text ? (int)strlen(text) : 0;
    if (n > cch - 1)
        n = cch - 1;
    memcpy(buf, text, n);
    buf[n] = 0;
    return n;
}

static int walk(Window parent, EnumProc proc, int lParam, int deep)
{
    Window root, up, *kids = NULL;
    unsigned n = 0, i;
    int go = 1;
    if (XQueryTree(dpy, parent, &root, &up, &kids, &n))
        for (i = 0; i < n && go; i++)
            if ((go = proc(kids[i], lParam)) && deep)
                go = walk(kids[i], proc, lParam, 1);
    if (kids)
        XFree(kids);
    return go;
}

int EnumWindows(EnumProc proc, int lParam)
{
    if (!begin())
        return 0;
    walk(DefaultRootWindow(dpy), proc, lParam, 0);
    end();
    return 1;
}

int EnumChildWindows(intptr_t hWndParent, EnumProc proc, int lParam)
{
    if (!begin())
        return 0;
    walk(hWndParent, proc, lParam, 1);
    end();
    return 1;
}

int GetClassNameA(intptr_t hWnd, char *buf, int cch)
{
    XClassHint hint = { NULL, NULL };
    int n = 0;
    if (cch < 1 || !begin())
        return 0;
    buf[0] = 0;
    if (XGetClassHint(dpy, hWnd, &hint)) {
        n = copy_text(buf, hint.res_class, cch);
        XFree(hint.res_name);
        XFree(hint.res_class);
    }
    end();
    return n;
}

int GetWindowTextA(intptr_t hWnd, char *buf, int cch)
{
    XTextProperty name;
    int n = 0;
    if (cch < 1 || !begin())
        return 0;
    buf[0] = 0;
    if (XGetWMName(dpy, hWnd, &name)) {
        n = copy_text(buf, (const char *)name.value, cch);
        XFree(name.value);
    }
    end();
    return n;
}

int IsWindowVisible(intptr_t hWnd)
{
    XWindowAttributes a;
    int viewable;
    if (!begin())
        return 0;
    viewable = XGetWindowAttributes(dpy, hWnd, &a) && a.map_state == IsViewable;
    end();
    return viewable;
}

int GetWindowRect(intptr_t hWnd, RECT *rect)
{
    XWindowAttributes a;
    Window child;
    int x, y, ok;
    if (!begin())
        return 0;
    ok = XGetWindowAttributes(dpy, hWnd, &a) &&
         XTranslateCoordinates(dpy, hWnd, a.root, 0, 0, &x, &y, &child);
    if (ok) {
        rect->left = x;
        rect->top = y;
        rect->right = x + a.width;
        rect->bottom = y + a.height;
    }
    end();
    return ok;
}

/* One colour channel of a pixel, scaled to 0..255. */
static unsigned channel(unsigned long pixel, unsigned long mask)
{
    if (!mask)
        return 0;
    while (!(mask & 1)) {
        mask >>= 1;
        pixel >>= 1;
    }
    return (unsigned)((pixel & mask) * 255 / mask);
}

int PrintWindow(intptr_t hWnd, void *hdcBlt, int nFlags)
{
    XWindowAttributes a;
    XImage *image = NULL;
    uint32_t *pixels;
    void *bitmap = NULL, *hdc;
    int x, y, ok = 0;
    if (!begin())
        return 0;
    if (XGetWindowAttributes(dpy, hWnd, &a) && a.map_state == IsViewable)
        image = XGetImage(dpy, hWnd, 0, 0, a.width, a.height, AllPlanes, ZPixmap);
    end();
    if (!image)
        return 0;
    pixels = malloc((size_t)a.width * a.height * 4);
    for (y = 0; y < a.height; y++)
        for (x = 0; x < a.width; x++) {
            unsigned long p = XGetPixel(image, x, y);
            /* libgdiplus reads the unused top byte as alpha: it is set opaque. */
            pixels[y * a.width + x] = 0xFF000000u | channel(p, image->red_mask) << 16 |
                                      channel(p, image->green_mask) << 8 | channel(p, image->blue_mask);
        }
    XDestroyImage(image);
    /* The graphics stays busy while its HDC is out: free it to draw, then take the HDC again. */
    GdipReleaseDC(hdcBlt, hdcBlt);
    if (GdipCreateBitmapFromScan0(a.width, a.height, a.width * 4, PixelFormat32bppRGB, pixels, &bitmap) == 0) {
        ok = GdipDrawImageI(hdcBlt, bitmap, 0, 0) == 0;
        GdipDisposeImage(bitmap);
    }
    GdipGetDC(hdcBlt, &hdc);
    free(pixels);
    return ok;
}

/* Nothing (NULL) matches any class or title; otherwise they must be equal. */
static int matches(Window w, const char *cls, const char *title)
{
    char buf[256];
    if (cls && (GetClassNameA(w, buf, sizeof buf), strcmp(buf, cls)))
        return 0;
    return !title || (GetWindowTextA(w, buf, sizeof buf), !strcmp(buf, title));
}

intptr_t FindWindowEx(intptr_t parentHandle, intptr_t childAfter, const char *cls, const char *title)
{
    Window root, up, *kids = NULL, found = 0;
    unsigned n = 0, i;
    int started = !childAfter;
    if (!begin())
        return 0;
    if (XQueryTree(dpy, parentHandle ? (Window)parentHandle : DefaultRootWindow(dpy), &root, &up, &kids, &n))
        for (i = 0; i < n && !found; i++) {
            if (started && matches(kids[i], cls, title))
                found = kids[i];
            started = started || kids[i] == (Window)childAfter;
        }
    if (kids)
        XFree(kids);
    end();
    return found;
}

intptr_t FindWindow(const char *cls, const char *title)
{
    return FindWindowEx(0, 0, cls, title);
}
