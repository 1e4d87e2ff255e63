/* Stand-in for the Windows Helper.dll on X11: Xlib captures the screen into libgdiplus bitmaps,
   and a listener thread grabs the Print key. Built as libHelper.so by Helper.targets. */
#include <X11/Xlib.h>
#include <X11/Xutil.h>
#include <X11/keysym.h>
#include <pthread.h>
#include <stdint.h>
#include <unistd.h>

typedef struct { uint32_t version; void *debug; int no_thread; int no_codecs; } GdiplusStartupInput;
int GdiplusStartup(uintptr_t *token, const GdiplusStartupInput *input, void *output);
void GdiplusShutdown(uintptr_t token);
int GdipCreateBitmapFromScan0(int width, int height, int stride, int format, char *scan0, void **bitmap);
int GdipDisposeImage(void *image);
#define PixelFormat32bppRGB 0x22009

typedef void (*PrintScreenCallback)(int mode);
static PrintScreenCallback callback;
static int callback_mode;
static volatile int listening;
static pthread_t listener;

int SetPrintScreen(PrintScreenCallback pDelegate, int SnapMode)
{
    callback = pDelegate;
    callback_mode = SnapMode;
    return 1;
}

static void *Listen(void *arg)
{
    Display *display = arg;
    Window root = DefaultRootWindow(display);
    KeyCode key = XKeysymToKeycode(display, XK_Print);
    XEvent event;
    XGrabKey(display, key, AnyModifier, root, True, GrabModeAsync, GrabModeAsync);
    while (listening) {
        while (XPending(display)) {
            XNextEvent(display, &event);
            if (event.type == KeyPress && callback)
                callback(callback_mode);
        }
        usleep(20000);
    }
    XUngrabKey(display, key, AnyModifier, root);
    XCloseDisplay(display);
    return NULL;
}

int RegisterListener(int bRegister)
{
    Display *display;
    if (!bRegister) {
        if (listening) {
            listening = 0;
            pthread_join(listener, NULL);
        }
        return 1;
    }
    if (listening)
        return 1;
    if (!(display = XOpenDisplay(NULL)))
        return 0;
    listening = 1;
    pthread_create(&listener, NULL, Listen, display);
    return 1;
}

/* Waits for a drag with the mouse and gives the rectangle from press to release. */
static int DragRegion(Display *display, Window root, int *x, int *y, int *width, int *height)
{
    XEvent event;
    if (XGrabPointer(display, root, False, ButtonPressMask | ButtonReleaseMask, GrabModeAsync,
                     GrabModeAsync, None, None, CurrentTime) != GrabSuccess)
        return 0;
    do XNextEvent(display, &event); while (event.type != ButtonPress);
    *x = event.xbutton.x_root;
    *y = event.xbutton.y_root;
    do XNextEvent(display, &event); while (event.type != ButtonRelease);
    XUngrabPointer(display, CurrentTime);
    *width = event.xbutton.x_root - *x;
    *height = event.xbutton.y_root - *y;
    if (*width < 0) *x += *width, *width = -*width;
    if (*height < 0) *y += *height, *height = -*height;
    return 1;
}

/* The pixels of the bitmap handed out last, kept until the next capture. The caller frees the
   bitmap itself with DeleteObject. */
static XImage *last_image;

void *GetSnapType(int SnapType)
{
    /* Opened once: X refuses a connection now and then when they come and go quickly. */
    static Display *display;
    uintptr_t token = 0;
    GdiplusStartupInput input = { 1, NULL, 0, 0 };
    Window root, focus, child;
    XWindowAttributes screen, window;
    int x = 0, y = 0, width, height, revert, found = 1;
    void *bitmap = NULL;

    if (last_image) {
        XDestroyImage(last_image);
        last_image = NULL;
    }
    if (!display && !(display = XOpenDisplay(NULL)))
        return NULL;
    root = DefaultRootWindow(display);
    XGetWindowAttributes(display, root, &screen);
    width = screen.width;
    height = screen.height;
    if (SnapType == 1) {
        XGetInputFocus(display, &focus, &revert);
        if (focus != None && focus != PointerRoot && focus != root) {
            XGetWindowAttributes(display, focus, &window);
            XTranslateCoordinates(display, focus, root, 0, 0, &x, &y, &child);
            width = window.width;
            height = window.height;
        }
    } else if (SnapType == 2)
        found = DragRegion(display, root, &x, &y, &width, &height);
    else if (SnapType != 0)
        found = 0;
    /* Only the part of the rectangle that lies on the screen can be read. */
    if (x < 0) width += x, x = 0;
    if (y < 0) height += y, y = 0;
    if (x + width > screen.width) width = screen.width - x;
    if (y + height > screen.height) height = screen.height - y;
    if (found && width > 0 && height > 0)
        last_image = XGetImage(display, root, x, y, width, height, AllPlanes, ZPixmap);
    if (!last_image)
        return NULL;
    /* GDI+ must run to make the bitmap. Where System.Drawing has not started it yet, it is
       started here (the token is then nonzero) and stopped again at once: left running, it
       would give System.Drawing no token, and Mono then frees no Bitmap that is disposed. */
    GdiplusStartup(&token, &input, NULL);
    if (last_image->bits_per_pixel != 32 ||
        GdipCreateBitmapFromScan0(width, height, last_image->bytes_per_line, PixelFormat32bppRGB,
                                  last_image->data, &bitmap) != 0)
        bitmap = NULL;
    if (token)
        GdiplusShutdown(token);
    if (!bitmap) {
        XDestroyImage(last_image);
        last_image = NULL;
        return NULL;
    }
    /* The bitmap holds these pixels. X leaves the fourth byte of each one zero, which
       libgdiplus would save as transparency. */
    for (x = 3; x < last_image->bytes_per_line * height; x += 4)
        last_image->data[x] = (char)0xff;
    return bitmap;
}

/* Stands in for gdi32's DeleteObject on the bitmaps that GetSnapType hands out: the
   ScreenSnaperGadget.dll.config beside this file maps gdi32.dll here. */
int DeleteObject(void *hObject)
{
    return GdipDisposeImage(hObject) == 0;
}

int ShowSettings(void)
{
    Display *display = XOpenDisplay(NULL);
    Window window;
    XEvent event;
    if (!display)
        return 0;
    window = XCreateSimpleWindow(display, DefaultRootWindow(display), 100, 100, 240, 80, 1,
                                 BlackPixel(display, 0), WhitePixel(display, 0));
    XStoreName(display, window, "Helper settings");
    XSelectInput(display, window, KeyPressMask | ButtonPressMask);
    XMapRaised(display, window);
    do XNextEvent(display, &event); while (event.type != KeyPress && event.type != ButtonPress);
    XDestroyWindow(display, window);
    XCloseDisplay(display);
    return 1;
}
