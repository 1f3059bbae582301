/* Stand-in for the HID cache McHid.dll (libMcHid.so) with the panel behind it. The panel is the
 * text file named by MCHID_PANEL, read from its start and then followed, one event a line, all
 * numbers hex:
 *   plug H VID PID        unplug H        read H B0 B1 B2 B3 B4 B5
 * Each event is posted to the window given to hidConnect as message 0x80C8, wParam 1 (plugged),
 * 2 (unplugged) or 4 (report ready, while read notification is on for H), lParam H. A report
 * waits until hidRead takes it (at most a second) before the next line is read. */
#include <X11/Xlib.h>
#include <pthread.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>
#include <unistd.h>

#define WM_REGISTER 0x80C8
#define MAX_DEVICES 16

int PostMessageA(long hwnd, unsigned int msg, long wParam, long lParam);

struct device { int used, handle, vendor, product, notify, unread; unsigned char report[6]; };
struct panel { long hwnd; FILE *file; };

static struct device devices[MAX_DEVICES];
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static pthread_cond_t taken = PTHREAD_COND_INITIALIZER;

/* The device of handle h; with add, a free slot becomes it. Called under lock. */
static struct device *find(int h, int add)
{
    struct device *free_slot = NULL;
    for (int i = 0; i < MAX_DEVICES; i++) {
        if (devices[i].used && devices[i].handle == h)
            return &devices[i];
        if (!devices[i].used && !free_slot)
            free_slot = &devices[i];
    }
    if (!add || !free_slot)
        return NULL;
    memset(free_slot, 0, sizeof *free_slot);
    free_slot->used = 1;
    free_slot->handle = h;
    return free_slot;
}

static void event(struct panel *p, const char *line)
{
    unsigned int h, a, b, r[6];
    struct device *d;
    pthread_mutex_lock(&lock);
    if (sscanf(line, "plug %x %x %x", &h, &a, &b) == 3 && (d = find(h, 1))) {
        d->vendor = a;
        d->product = b;
        PostMessageA(p->hwnd, WM_REGISTER, 1, h);
    } else if (sscanf(line, "unplug %x", &h) == 1 && find(h, 0)) {
        PostMessageA(p->hwnd, WM_REGISTER, 2, h);
    } else if (sscanf(line, "read %x %x %x %x %x %x %x", &h, &r[0], &r[1], &r[2], &r[3], &r[4], &r[5]) == 7
               && (d = find(h, 0))) {
        for (int i = 0; i < 6; i++)
            d->report[i] = (unsigned char)r[i];
        if (d->notify) {
            struct timespec until;
            clock_gettime(CLOCK_REALTIME, &until);
            until.tv_sec += 1;
            d->unread = 1;
            PostMessageA(p->hwnd, WM_REGISTER, 4, h);
            while (d->unread && pthread_cond_timedwait(&taken, &lock, &until) == 0)
                ;
        }
    }
    pthread_mutex_unlock(&lock);
}

static void *follow(void *arg)
{
    struct panel *p = arg;
    char line[256];
    for (;;) {
        long start = ftell(p->file);
        if (fgets(line, sizeof line, p->file) && strchr(line, '\n')) {
            event(p, line);
            continue;
        }
        clearerr(p->file);
        fseek(p->file, start, SEEK_SET);
        usleep(20000);
    }
    return NULL;
}

int hidConnect(int hwnd)
{
    const char *name = getenv("MCHID_PANEL");
    Display *dpy = XOpenDisplay(NULL);
    FILE *file = name ? fopen(name, "r") : NULL;
    struct panel *p;
    pthread_t thread;
    if (dpy)
        XCloseDisplay(dpy);
    if (!dpy || !file) {
        if (file)
            fclose(file);
        return 0;
    }
    p = malloc(sizeof *p);
    p->hwnd = hwnd;
    p->file = file;
    pthread_create(&thread, NULL, follow, p);
    pthread_detach(thread);
    return 1;
}

static int device_id(int h, int product)
{
    pthread_mutex_lock(&lock);
    struct device *d = find(h, 0);
    int id = !d ? 0 : product ? d->product : d->vendor;
    pthread_mutex_unlock(&lock);
    return id;
}

int hidGetVendorID(int h)
{
    return device_id(h, 0);
}

int hidGetProductID(int h)
{
    return device_id(h, 1);
}

void hidSetReadNotify(int h, int on)
{
    pthread_mutex_lock(&lock);
    struct device *d = find(h, 0);
    if (d)
        d->notify = on;
    pthread_mutex_unlock(&lock);
}

int hidRead(int h, unsigned char *data)
{
    pthread_mutex_lock(&lock);
    struct device *d = find(h, 0);
    if (d) {
        memcpy(data, d->report, 6);
        d->unread = 0;
        pthread_cond_broadcast(&taken);
    }
    pthread_mutex_unlock(&lock);
    return d != NULL;
}
