/*
 * Stand-in for the screen-saver settings dialog whose preview pane hosts a saver started with /p.
 * Usage: previewhost [-colon] COMMAND [ARGS...]
 * It shows a small pane window, starts COMMAND ARGS... with "/p" and the pane's window id in decimal
 * (or "/p:ID" with -colon), keeps the pane up a few seconds, closes it, then reports whether the
 * saver ended by itself within a few seconds: exit code 0 if it did, 1 if it had to be killed.
 */
#include <signal.h>
#include <stdio.h>
#include <string.h>
#include <sys/wait.h>
#include <unistd.h>
#include <X11/Xlib.h>

#define PANE_SECONDS 6
#define END_SECONDS 5

int main(int argc, char **argv) {
    int colon = argc > 1 && strcmp(argv[1], "-colon") == 0;
    char **command = argv + 1 + colon;
    int count = argc - 1 - colon;
    char id[32], flag[40];
    char *args[count + 3];
    Display *display = XOpenDisplay(NULL);
    Window pane, root, parent, *children;
    unsigned int n;
    pid_t saver;
    int status, i;

    if (count < 1 || !display) {
        fprintf(stderr, "usage: previewhost [-colon] COMMAND [ARGS...], with DISPLAY set\n");
        return 2;
    }
    pane = XCreateSimpleWindow(display, DefaultRootWindow(display), 100, 100, 320, 240, 0, 0, 0);
    XStoreName(display, pane, "Preview");
    XMapWindow(display, pane);
    XSync(display, False);

    snprintf(id, sizeof id, "%lu", pane);
    snprintf(flag, sizeof flag, "/p:%lu", pane);
    for (i = 0; i < count; i++) args[i] = command[i];
    if (colon) {
        args[count] = flag;
        args[count + 1] = NULL;
    } else {
        args[count] = "/p";
        args[count + 1] = id;
        args[count + 2] = NULL;
    }
    saver = fork();
    if (saver == 0) {
        close(ConnectionNumber(display));
        execvp(args[0], args);
        perror(args[0]);
        _exit(127);
    }
    sleep(PANE_SECONDS);

    /* Children in the save-set go back to the root when this connection closes, instead of being
     * destroyed with the pane, so the saver sees the pane gone and ends by its own check. */
    if (XQueryTree(display, pane, &root, &parent, &children, &n)) {
        for (i = 0; i < (int)n; i++) XAddToSaveSet(display, children[i]);
        if (children) XFree(children);
    }
    XCloseDisplay(display);

    for (i = 0; i < END_SECONDS * 10; i++) {
        if (waitpid(saver, &status, WNOHANG) == saver) {
            printf("saver ended by itself after the pane closed\n");
            return 0;
        }
        usleep(100000);
    }
    kill(saver, SIGKILL);
    waitpid(saver, &status, 0);
    printf("saver still running after the pane closed\n");
    return 1;
}
