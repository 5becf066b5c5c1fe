/*
 * Stand-in for Windows' user32.dll: the two functions that ScreenSaverForm's preview calls,
 * SetParent and GetClientRect, done with Xlib. Built as libuser32.so, which Mono finds on
 * LD_LIBRARY_PATH when the code asks for user32.dll. Under Mono a form's Handle is an X window
 * inside the form's top-level X window, and a window handle is an X window id.
 */
#include <stdint.h>
#include <X11/Xlib.h>

typedef struct
{
    int32_t left, top, right, bottom;
} RECT;

static Display *display;

static Display *Connection(void)
{
    if (display == NULL) display = XOpenDisplay(NULL);
    return display;
}

/* Moves the top-level window that holds the child into the new parent, at 0,0. */
void *SetParent(void *child, void *newParent)
{
    Window window = (Window)child, root, parent, *children;
    unsigned int count;
    for (;;)
    {
        if (!XQueryTree(Connection(), window, &root, &parent, &children, &count)) return NULL;
        if (children != NULL) XFree(children);
        if (parent == root) break;
        window = parent;
    }
    XReparentWindow(display, window, (Window)newParent, 0, 0);
    XSync(display, False);
    return (void *)parent;
}

/* The window's size, as a rectangle whose left and top are 0. */
int GetClientRect(void *window, RECT *rect)
{
    XWindowAttributes attributes;
    if (!XGetWindowAttributes(Connection(), (Window)window, &attributes)) return 0;
    rect->left = 0;
    rect->top = 0;
    rect->right = attributes.width;
    rect->bottom = attributes.height;
    return 1;
}
