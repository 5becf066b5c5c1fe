/*
 * Stand-in for the host of the /p preview, the Windows screen saver settings dialog: a window
 * with a preview area, whose window id it hands to the screen saver the way that dialog hands
 * the handle of its preview area. It waits until the screen saver ends.
 * Use: preview-host ScreenSaver.exe [/p | /p:]
 */
#include <stdio.h>
#include <string.h>
#include <sys/wait.h>
#include <unistd.h>
#include <X11/Xlib.h>

int main(int argc, char **argv)
{
    Display *display;
    Window host, area;
    char handle[32], joined[40];
    pid_t saver;
    if (argc < 2)
    {
        fprintf(stderr, "Use: preview-host ScreenSaver.exe [/p | /p:]\n");
        return 2;
    }
    display = XOpenDisplay(NULL);
    if (display == NULL) return 1;
    host = XCreateSimpleWindow(display, DefaultRootWindow(display), 0, 0, 400, 300, 0, 0, 0xC0C0C0);
    area = XCreateSimpleWindow(display, host, 100, 60, 200, 150, 1, 0, 0);
    XStoreName(display, host, "Screen saver preview");
    XMapWindow(display, area);
    XMapWindow(display, host);
    XSync(display, False);
    snprintf(handle, sizeof handle, "%lu", area);
    snprintf(joined, sizeof joined, "/p:%lu", area);
    saver = fork();
    if (saver == 0)
    {
        if (argc > 2 && strcmp(argv[2], "/p:") == 0)
            execlp("mono", "mono", argv[1], joined, (char *)NULL);
        else
            execlp("mono", "mono", argv[1], "/p", handle, (char *)NULL);
        return 127;
    }
    waitpid(saver, NULL, 0);
    XCloseDisplay(display);
    return 0;
}
