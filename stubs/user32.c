/*
 * Stand-in for USER32.DLL, the Windows desktop shell's windows, for running PhotoFrame under
 * Mono on Linux. It is not the real shell: it holds a small fixed desktop (a Progman window
 * with a SHELLDLL_DefView child, and an empty WorkerW) so that SetBottom in frmMain.vb finds
 * a host, and exports only the two calls SetBottom makes. SetParent moves nothing on screen;
 * it records the new parent and reports it on standard error.
 *
 * Build: gcc -shared -fPIC -o libUSER32.DLL.so user32.c
 * Mono finds libUSER32.DLL.so on LD_LIBRARY_PATH.
 */
#include <stdint.h>
#include <stdio.h>
#include <string.h>

#define MAX_WINDOWS 64

typedef struct {
    intptr_t handle;
    intptr_t parent;            /* 0: a top-level window of the desktop */
    const char *class_name;
} Window;

static Window windows[MAX_WINDOWS] = {
    { 0x10001, 0, "Progman" },
    { 0x10002, 0x10001, "SHELLDLL_DefView" },
    { 0x10003, 0, "WorkerW" },
};
static int window_count = 3;

static Window *find(intptr_t handle)
{
    for (int i = 0; i < window_count; i++)
        if (windows[i].handle == handle)
            return &windows[i];
    return NULL;
}

/* The next child of hWndParent after hWndChildAfter whose class is lpClassName (NULL: any).
   The windows here have no titles, so only a NULL or empty lpWindowName matches. */
intptr_t FindWindowEx(intptr_t hWndParent, intptr_t hWndChildAfter,
                      const char *lpClassName, const char *lpWindowName)
{
    int i = 0;
    if (hWndChildAfter != 0) {
        Window *after = find(hWndChildAfter);
        if (after == NULL)
            return 0;
        i = (int)(after - windows) + 1;
    }
    for (; i < window_count; i++) {
        Window *w = &windows[i];
        if (w->parent != hWndParent)
            continue;
        if (lpClassName != NULL && (w->class_name == NULL || strcmp(lpClassName, w->class_name) != 0))
            continue;
        if (lpWindowName != NULL && lpWindowName[0] != '\0')
            continue;
        return w->handle;
    }
    return 0;
}

/* Puts hWndChild under hWndNewParent and returns its old parent (0 for a window that had none). */
intptr_t SetParent(intptr_t hWndChild, intptr_t hWndNewParent)
{
    Window *child = find(hWndChild);
    Window *parent = find(hWndNewParent);
    intptr_t old;
    if (child == NULL) {
        if (window_count == MAX_WINDOWS)
            return 0;
        child = &windows[window_count++];
        child->handle = hWndChild;
        child->parent = 0;
        child->class_name = NULL;
    }
    old = child->parent;
    child->parent = hWndNewParent;
    fprintf(stderr, "SetParent: window %ld now under %s\n", (long)hWndChild,
            parent != NULL && parent->class_name != NULL ? parent->class_name : "an unknown window");
    return old;
}
