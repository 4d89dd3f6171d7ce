/* Stand-in for the two functions of Windows' user32.dll that Form1 calls, built as libuser32.so
   beside Marshmallow.exe, where Mono finds it for "user32.dll". SendMessage with WM_NCLBUTTONDOWN and
   HTCAPTION moves the window with the pointer until the left button is released, as Windows does. */
#include <X11/Xlib.h>
#include <unistd.h>

#define WM_NCLBUTTONDOWN 0xA1
#define HTCAPTION 2

int ReleaseCapture(void) { return 1; }

int SendMessage(Window hWnd, int Msg, int wParam, int lParam)
{
    if (Msg != WM_NCLBUTTONDOWN || wParam != HTCAPTION) return 0;
    Display *display = XOpenDisplay(NULL);
    if (!display) return 0;
    Window root, parent, *children, top = hWnd, child;
    unsigned int count, mask;
    int startX, startY, x, y, windowX, windowY;
    /* The form's top-level window is the root window's child */
    while (XQueryTree(display, top, &root, &parent, &children, &count)) {
        if (children) XFree(children);
        if (parent == root) break;
        top = parent;
    }
    XWindowAttributes attributes;
    XGetWindowAttributes(display, top, &attributes);
    XQueryPointer(display, root, &root, &child, &startX, &startY, &windowX, &windowY, &mask);
    while (mask & Button1Mask) {
        usleep(10000);
        XQueryPointer(display, root, &root, &child, &x, &y, &windowX, &windowY, &mask);
        XMoveWindow(display, top, attributes.x + x - startX, attributes.y + y - startY);
        XFlush(display);
    }
    XCloseDisplay(display);
    return 0;
}
