/* Stand-in for the Windows CE device's aygshell.dll, built to libaygshell.so beside
 * filewatcher.exe. It holds the shell's change notices: a registered folder is watched with
 * inotify on a thread of its own, and each change is posted to the registered window as
 * WM_FILECHANGEINFO through the coredll stand-in's PostMessageW, LParam pointing to a
 * FILECHANGENOTIFY that SHChangeNotifyFree releases. The program keeps the notice's pointers
 * in 32 bits, so a notice and its strings lie below 0x80000000. */
#include <dirent.h>
#include <iconv.h>
#include <limits.h>
#include <poll.h>
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/inotify.h>
#include <sys/mman.h>
#include <sys/stat.h>
#include <unistd.h>

#define WM_FILECHANGEINFO 33025
#define SHCNE_RENAMEITEM 0x1
#define SHCNE_CREATE 0x2
#define SHCNE_DELETE 0x4
#define SHCNE_MKDIR 0x8
#define SHCNE_RMDIR 0x10
#define SHCNE_UPDATEITEM 0x2000
#define SHCNE_RENAMEFOLDER 0x20000
#define FILE_ATTRIBUTE_DIRECTORY 0x10
#define FILE_ATTRIBUTE_NORMAL 0x80
#define WATCHED (IN_CREATE | IN_DELETE | IN_CLOSE_WRITE | IN_MOVED_FROM | IN_MOVED_TO | IN_ONLYDIR)
#define HEADER 16

typedef struct {
    int32_t dwEventMask;
    const char *pszWatchDir; /* UTF-16 */
    int32_t fRecursive;
} SHCHANGENOTIFYENTRY;

typedef struct {
    int32_t dwRefCount, cbSize, wEventId;
    uint32_t uFlags;
    int32_t dwItem1, dwItem2, dwAttributes, dwLowDateTime, dwHighDateTime;
    uint32_t nFileSize;
} FILECHANGENOTIFY;

typedef struct {
    int wd;
    char *rel; /* the folder below the watched one, "" for the watched one */
} watch;

typedef struct reg {
    void *hwnd;
    int32_t mask, recursive;
    char root[PATH_MAX]; /* the watched folder as registered, UTF-8 */
    int fd;
    volatile int stop;
    watch *watches;
    int count;
    struct reg *next;
} reg;

int PostMessageW(void *hwnd, int32_t message, intptr_t wParam, intptr_t lParam);

static reg *regs;
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;

/* Converts between UTF-8 and UTF-16LE; returns the bytes written, or -1. */
static long convert(const char *from, const char *to, const char *in, size_t inlen, char *out, size_t outlen)
{
    iconv_t cd = iconv_open(to, from);
    char *src = (char *)in, *dst = out;
    size_t left = outlen;
    if (cd == (iconv_t)-1)
        return -1;
    size_t r = iconv(cd, &src, &inlen, &dst, &left);
    iconv_close(cd);
    return r == (size_t)-1 ? -1 : (long)(outlen - left);
}

/* Anonymous memory that lies wholly below 0x80000000, with its size in a header before it. */
static char *low_alloc(size_t size)
{
    static uintptr_t hint = 0x10000000;
    size += HEADER;
    pthread_mutex_lock(&lock);
    for (int tries = 0; tries < 0x800; tries++) {
        char *p = mmap((void *)hint, size, PROT_READ | PROT_WRITE, MAP_PRIVATE | MAP_ANONYMOUS, -1, 0);
        if (p == MAP_FAILED)
            break;
        if ((uintptr_t)p + size <= 0x80000000u) {
            hint = (uintptr_t)p + size < 0x7ff00000 ? (uintptr_t)p + size : 0x10000000;
            pthread_mutex_unlock(&lock);
            *(size_t *)p = size;
            return p + HEADER;
        }
        munmap(p, size);
        hint = hint + 0x100000 < 0x7ff00000 ? hint + 0x100000 : 0x10000000;
    }
    pthread_mutex_unlock(&lock);
    return NULL;
}

static void join(char *out, const char *a, const char *b)
{
    if (*a && *b)
        snprintf(out, PATH_MAX, "%s/%s", a, b);
    else
        snprintf(out, PATH_MAX, "%s", *a ? a : b);
}

/* Posts one notice for rel (and for a rename, its new path newrel), both below the root. */
static void post(reg *r, int32_t id, const char *rel, const char *newrel)
{
    char path[2][PATH_MAX];
    long len[2] = {0, 0};
    struct stat st;
    if (!(r->mask & id))
        return;
    for (int i = 0; i < (newrel ? 2 : 1); i++) {
        join(path[i], r->root, i ? newrel : rel);
        len[i] = strlen(path[i]);
    }
    char *block = low_alloc(sizeof(FILECHANGENOTIFY) + 2 * (len[0] + len[1]) + 4);
    if (block == NULL)
        return;
    FILECHANGENOTIFY *n = (FILECHANGENOTIFY *)block;
    char *text = block + sizeof *n;
    n->cbSize = sizeof *n;
    n->wEventId = id;
    for (int i = 0; i < 2 && len[i]; i++) {
        long bytes = convert("UTF-8", "UTF-16LE", path[i], len[i], text, 2 * len[i]);
        *(i ? &n->dwItem2 : &n->dwItem1) = (int32_t)(intptr_t)text;
        text += (bytes < 0 ? 0 : bytes) + 2;
    }
    if (lstat(path[newrel ? 1 : 0], &st) == 0) {
        uint64_t t = ((uint64_t)st.st_mtim.tv_sec + 11644473600ULL) * 10000000ULL + st.st_mtim.tv_nsec / 100;
        n->dwAttributes = S_ISDIR(st.st_mode) ? FILE_ATTRIBUTE_DIRECTORY : FILE_ATTRIBUTE_NORMAL;
        n->dwLowDateTime = (int32_t)(uint32_t)t;
        n->dwHighDateTime = (int32_t)(uint32_t)(t >> 32);
        n->nFileSize = (uint32_t)st.st_size;
    }
    if (!PostMessageW(r->hwnd, WM_FILECHANGEINFO, 0, (intptr_t)n))
        munmap(block - HEADER, *(size_t *)(block - HEADER));
}

/* Watches the folder rel and, when the registration is recursive, every folder below it;
 * with announce set, each item found inside is posted as created. */
static void add_tree(reg *r, const char *rel, int announce)
{
    char path[PATH_MAX], child[PATH_MAX];
    struct dirent *d;
    join(path, r->root, rel);
    int wd = inotify_add_watch(r->fd, path, WATCHED);
    if (wd < 0)
        return;
    r->watches = realloc(r->watches, (r->count + 1) * sizeof(watch));
    r->watches[r->count++] = (watch){wd, strdup(rel)};
    DIR *dir = opendir(path);
    while (dir && (d = readdir(dir))) {
        if (!strcmp(d->d_name, ".") || !strcmp(d->d_name, ".."))
            continue;
        join(child, rel, d->d_name);
        if (announce)
            post(r, d->d_type == DT_DIR ? SHCNE_MKDIR : SHCNE_CREATE, child, NULL);
        if (d->d_type == DT_DIR && r->recursive)
            add_tree(r, child, announce);
    }
    if (dir)
        closedir(dir);
}

static int below(const char *rel, const char *folder)
{
    size_t n = strlen(folder);
    return strncmp(rel, folder, n) == 0 && (rel[n] == '\0' || rel[n] == '/');
}

/* A folder moved or renamed: its watches and those below it follow it to newrel, or are
 * dropped when newrel is NULL (it left the watched tree). */
static void move_watches(reg *r, const char *rel, const char *newrel)
{
    char path[PATH_MAX];
    for (int i = 0; i < r->count; i++) {
        if (!below(r->watches[i].rel, rel))
            continue;
        if (newrel) {
            join(path, newrel, r->watches[i].rel + strlen(rel) + (r->watches[i].rel[strlen(rel)] == '/'));
            free(r->watches[i].rel);
            r->watches[i].rel = strdup(path);
        } else {
            inotify_rm_watch(r->fd, r->watches[i].wd);
            free(r->watches[i].rel);
            r->watches[i--] = r->watches[--r->count];
        }
    }
}

/* A move whose other half has not come: the item left the watched tree. */
static void moved_out(reg *r, char *pending, int *pending_dir)
{
    if (!*pending)
        return;
    post(r, *pending_dir ? SHCNE_RMDIR : SHCNE_DELETE, pending, NULL);
    if (*pending_dir)
        move_watches(r, pending, NULL);
    *pending = '\0';
}

static void *watch_thread(void *arg)
{
    reg *r = arg;
    char buf[16384] __attribute__((aligned(__alignof__(struct inotify_event))));
    char rel[PATH_MAX], pending[PATH_MAX] = "";
    uint32_t cookie = 0;
    int pending_dir = 0;
    while (!r->stop) {
        struct pollfd pfd = {r->fd, POLLIN, 0};
        if (poll(&pfd, 1, 200) <= 0) {
            moved_out(r, pending, &pending_dir);
            continue;
        }
        ssize_t len = read(r->fd, buf, sizeof buf);
        for (char *p = buf; len > 0 && p < buf + len;) {
            struct inotify_event *ev = (struct inotify_event *)p;
            p += sizeof *ev + ev->len;
            int i = 0, dir = (ev->mask & IN_ISDIR) != 0;
            while (i < r->count && r->watches[i].wd != ev->wd)
                i++;
            if (i == r->count || ev->len == 0)
                continue;
            join(rel, r->watches[i].rel, ev->name);
            if ((ev->mask & IN_MOVED_TO) && *pending && ev->cookie == cookie) {
                post(r, pending_dir ? SHCNE_RENAMEFOLDER : SHCNE_RENAMEITEM, pending, rel);
                if (pending_dir)
                    move_watches(r, pending, rel);
                *pending = '\0';
                continue;
            }
            moved_out(r, pending, &pending_dir);
            if (ev->mask & IN_MOVED_FROM) {
                strcpy(pending, rel);
                pending_dir = dir;
                cookie = ev->cookie;
            } else if (ev->mask & (IN_CREATE | IN_MOVED_TO)) {
                post(r, dir ? SHCNE_MKDIR : SHCNE_CREATE, rel, NULL);
                if (dir && r->recursive)
                    add_tree(r, rel, 1);
            } else if (ev->mask & IN_DELETE) {
                post(r, dir ? SHCNE_RMDIR : SHCNE_DELETE, rel, NULL);
            } else if (ev->mask & IN_CLOSE_WRITE) {
                post(r, SHCNE_UPDATEITEM, rel, NULL);
            }
        }
    }
    close(r->fd);
    for (int i = 0; i < r->count; i++)
        free(r->watches[i].rel);
    free(r->watches);
    free(r);
    return NULL;
}

int SHChangeNotifyRegister(void *hwnd, const SHCHANGENOTIFYENTRY *entry)
{
    const char *dir = entry->pszWatchDir;
    size_t units = 0;
    pthread_t thread;
    reg *r = calloc(1, sizeof *r);
    while (dir[2 * units] || dir[2 * units + 1])
        units++;
    long bytes = convert("UTF-16LE", "UTF-8", dir, 2 * units, r->root, PATH_MAX - 1);
    r->fd = inotify_init1(IN_CLOEXEC);
    if (bytes < 0 || r->fd < 0) {
        if (r->fd >= 0)
            close(r->fd);
        free(r);
        return 0;
    }
    r->hwnd = hwnd;
    r->mask = entry->dwEventMask;
    r->recursive = entry->fRecursive;
    add_tree(r, "", 0);
    pthread_mutex_lock(&lock);
    r->next = regs;
    regs = r;
    pthread_mutex_unlock(&lock);
    pthread_create(&thread, NULL, watch_thread, r);
    pthread_detach(thread);
    return 1;
}

/* Stops the posting to hwnd; each watching thread ends at its next wake-up. */
int SHChangeNotifyDeregister(void *hwnd)
{
    int found = 0;
    pthread_mutex_lock(&lock);
    for (reg **link = &regs; *link;) {
        if ((*link)->hwnd == hwnd) {
            reg *r = *link;
            *link = r->next;
            r->stop = 1;
            found = 1;
        } else {
            link = &(*link)->next;
        }
    }
    pthread_mutex_unlock(&lock);
    return found;
}

void SHChangeNotifyFree(FILECHANGENOTIFY *notice)
{
    char *block = (char *)notice - HEADER;
    munmap(block, *(size_t *)block);
}
