/* Stand-in for the Windows CE device's coredll.dll, built to libcoredll.so beside each program
 * that loads it. It holds only the calls the programs and the other stand-ins make: memory for
 * the watched folder's name, the capture window, the device's Program Files folder (taken from
 * the environment variable WINCE_PROGRAM_FILES) and a posted-message queue that the
 * Microsoft.WindowsCE.Forms stand-in drains. */
#include <pthread.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>

#define LMEM_ZEROINIT 0x40
#define CSIDL_PROGRAM_FILES 0x26
#define PM_REMOVE 1

typedef struct {
    void *hwnd;
    int32_t message;
    intptr_t wParam;
    intptr_t lParam;
} MSG;

typedef struct node {
    MSG msg;
    struct node *next;
} node;

static node *queue_head, *queue_tail;
static pthread_mutex_t queue_lock = PTHREAD_MUTEX_INITIALIZER;

void *LocalAlloc(uint32_t uFlags, uint32_t uBytes)
{
    return (uFlags & LMEM_ZEROINIT) ? calloc(1, uBytes) : malloc(uBytes);
}

/* No window holds the mouse capture here. */
void *GetCapture(void)
{
    return NULL;
}

/* The caller's buffer holds 255 characters and the terminator. */
int SHGetSpecialFolderPath(void *hwnd, char *path, int csidl, int fCreate)
{
    const char *folder = getenv("WINCE_PROGRAM_FILES");
    if (csidl != CSIDL_PROGRAM_FILES || folder == NULL)
        return 0;
    strncpy(path, folder, 255);
    path[255] = '\0';
    return 1;
}

int PostMessageW(void *hwnd, int32_t message, intptr_t wParam, intptr_t lParam)
{
    node *n = malloc(sizeof *n);
    if (n == NULL)
        return 0;
    n->msg = (MSG){hwnd, message, wParam, lParam};
    n->next = NULL;
    pthread_mutex_lock(&queue_lock);
    if (queue_tail)
        queue_tail->next = n;
    else
        queue_head = n;
    queue_tail = n;
    pthread_mutex_unlock(&queue_lock);
    return 1;
}

/* Takes the oldest message posted to hwnd whose id lies in [min, max] (0 and 0: any), and
 * removes it from the queue when PM_REMOVE is set. */
int PeekMessageW(MSG *msg, void *hwnd, uint32_t min, uint32_t max, uint32_t remove)
{
    node *n, *prev = NULL;
    pthread_mutex_lock(&queue_lock);
    for (n = queue_head; n; prev = n, n = n->next)
        if (n->msg.hwnd == hwnd && ((min == 0 && max == 0) ||
            ((uint32_t)n->msg.message >= min && (uint32_t)n->msg.message <= max)))
            break;
    if (n) {
        *msg = n->msg;
        if (remove & PM_REMOVE) {
            *(prev ? &prev->next : &queue_head) = n->next;
            if (queue_tail == n)
                queue_tail = prev;
            free(n);
        }
    }
    pthread_mutex_unlock(&queue_lock);
    return n != NULL;
}
