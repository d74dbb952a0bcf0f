/* Stand-in for the Windows user32 DLL, for running the connector under Mono on X11. It holds the
 * two functions that the code calls, GetWindowTextA and SendMessageA with WM_COPYDATA, and works
 * between processes. A window handle is an X window id, as Mono's Control.Handle is.
 * A message reaches the window's WndProc through Mono's X11 driver, which takes a ClientMessage of
 * the atom "_SWF_PostMessageAtom" as a posted message. Only 32 bits of each value cross the X
 * server, so the COPYDATASTRUCT and its bytes are copied into a file that every process maps at
 * one fixed low address when it first calls into this library. */
#define _GNU_SOURCE
#include <X11/Xlib.h>
#include <fcntl.h>
#include <stdint.h>
#include <string.h>
#include <sys/mman.h>
#include <unistd.h>

#define WM_COPYDATA 0x4A
#define SHARED_BASE ((unsigned char *)0x10000000)
#define SHARED_SIZE (1 << 20)
#define SHARED_FILE "/tmp/user32-stand-in.map"

typedef struct {
    uintptr_t dwData;
    uint32_t cbData;
    void *lpData;
} COPYDATASTRUCT;

/* The mapping's first 8 bytes count the bytes handed out; messages are laid in turn after them,
 * wrapping around in the first half, so that a message always fits. */
static unsigned char *shared;
static Display *display;

__attribute__((constructor)) static void map_shared(void)
{
    int fd = open(SHARED_FILE, O_RDWR | O_CREAT, 0666);
    void *at;

    if (fd < 0) return;
    if (ftruncate(fd, SHARED_SIZE) == 0) {
        at = mmap(SHARED_BASE, SHARED_SIZE, PROT_READ | PROT_WRITE, MAP_SHARED | MAP_FIXED_NOREPLACE, fd, 0);
        if (at == SHARED_BASE) shared = at;
    }
    close(fd);
}

static int open_display(void)
{
    if (!display) display = XOpenDisplay(NULL);
    return display != NULL;
}

/* Whether target lies in the tree below w, so that a stale handle is not touched. */
static int has_window(Window w, Window target)
{
    Window root, parent, *children;
    unsigned int n, i;
    int found = w == target;

    if (!found && XQueryTree(display, w, &root, &parent, &children, &n)) {
        for (i = 0; i < n && !found; i++) found = has_window(children[i], target);
        if (children) XFree(children);
    }
    return found;
}

/* Copies the title of the window, or of its first ancestor with one, and returns its length. */
int GetWindowTextA(unsigned int hWnd, char *lpString, int nMaxCount)
{
    Window w = hWnd, root, parent, *children;
    unsigned int n;
    char *name;
    int count;

    if (nMaxCount <= 0 || !open_display() || !has_window(DefaultRootWindow(display), w)) return 0;
    while (w != DefaultRootWindow(display)) {
        if (XFetchName(display, w, &name) && name) {
            count = strlen(name);
            if (count > nMaxCount - 1) count = nMaxCount - 1;
            memcpy(lpString, name, count);
            lpString[count] = '\0';
            XFree(name);
            return count;
        }
        if (!XQueryTree(display, w, &root, &parent, &children, &n)) break;
        if (children) XFree(children);
        w = parent;
    }
    return 0;
}

/* Copies the COPYDATASTRUCT and its cbData bytes into the mapping and posts them to the window.
 * Unlike Windows, it returns before the message is handled: 1 when it was sent, else 0. */
int SendMessageA(unsigned int hWnd, unsigned int Msg, int wParam, const COPYDATASTRUCT *lParam)
{
    COPYDATASTRUCT *copy;
    XEvent ev;
    uint64_t size;

    if (Msg != WM_COPYDATA || !shared || !open_display() || !has_window(DefaultRootWindow(display), hWnd))
        return 0;
    size = (sizeof *copy + lParam->cbData + 15) & ~(uint64_t)15;
    if (size > SHARED_SIZE / 2 - 16) return 0;
    copy = (COPYDATASTRUCT *)(shared + 16 + __atomic_fetch_add((uint64_t *)shared, size, __ATOMIC_SEQ_CST) % (SHARED_SIZE / 2));
    copy->dwData = lParam->dwData;
    copy->cbData = lParam->cbData;
    copy->lpData = copy + 1;
    memcpy(copy->lpData, lParam->lpData, lParam->cbData);

    memset(&ev, 0, sizeof ev);
    ev.xclient.type = ClientMessage;
    ev.xclient.window = hWnd;
    ev.xclient.message_type = XInternAtom(display, "_SWF_PostMessageAtom", False);
    ev.xclient.format = 32;
    ev.xclient.data.l[0] = hWnd;
    ev.xclient.data.l[1] = Msg;
    ev.xclient.data.l[2] = wParam;
    ev.xclient.data.l[3] = (long)(uintptr_t)copy;
    if (!XSendEvent(display, hWnd, False, NoEventMask, &ev)) return 0;
    XFlush(display);
    return 1;
}
