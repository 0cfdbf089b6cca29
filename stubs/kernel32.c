/*
 * Stand-in for the parts of Windows' kernel32.dll that the library calls (APIWrapper in
 * AudioOutput.cs): VirtualAlloc, VirtualFree, GetCurrentThread and SetThreadPriority.
 * Built as libkernel32.so, which Mono loads for [DllImport("kernel32")].
 * Memory is reserved, committed, decommitted and released for real with mmap, mprotect,
 * madvise and munmap; failures return 0/NULL and leave errno for Marshal.GetLastWin32Error.
 */
#define _GNU_SOURCE
#include <errno.h>
#include <stdint.h>
#include <stdlib.h>
#include <pthread.h>
#include <sys/mman.h>
#include <unistd.h>

#define MEM_COMMIT 0x1000
#define MEM_RESERVE 0x2000
#define MEM_DECOMMIT 0x4000
#define MEM_RELEASE 0x8000
#define ERROR_INVALID_PARAMETER 87
#define ERROR_INVALID_ADDRESS 487

/* One record per reservation, so MEM_RELEASE with size 0 knows how much to unmap. */
struct reservation { uintptr_t base; size_t size; struct reservation *next; };
static struct reservation *reservations;
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;

static size_t page_size(void) { return (size_t)sysconf(_SC_PAGESIZE); }

static struct reservation *find(uintptr_t address, struct reservation ***link)
{
    struct reservation **p;
    for (p = &reservations; *p; p = &(*p)->next)
        if ((*p)->base <= address && address < (*p)->base + (*p)->size) {
            if (link) *link = p;
            return *p;
        }
    return NULL;
}

void *VirtualAlloc(void *address, uint32_t size, uint32_t type, uint32_t protect)
{
    size_t page = page_size();
    (void)protect;
    if (size == 0 || !(type & (MEM_COMMIT | MEM_RESERVE))) { errno = ERROR_INVALID_PARAMETER; return NULL; }
    pthread_mutex_lock(&lock);
    if (address == NULL) {
        /* Reserve address space; MEM_COMMIT without an address reserves and commits at once. */
        size_t length = (size + page - 1) & ~(page - 1);
        int prot = (type & MEM_COMMIT) ? PROT_READ | PROT_WRITE : PROT_NONE;
        void *p = mmap(NULL, length, prot, MAP_PRIVATE | MAP_ANONYMOUS | MAP_NORESERVE, -1, 0);
        struct reservation *r = p == MAP_FAILED ? NULL : malloc(sizeof *r);
        if (r == NULL) {
            if (p != MAP_FAILED) munmap(p, length);
            pthread_mutex_unlock(&lock);
            errno = ENOMEM;
            return NULL;
        }
        r->base = (uintptr_t)p; r->size = length; r->next = reservations; reservations = r;
        pthread_mutex_unlock(&lock);
        return p;
    }
    /* Commit pages inside an existing reservation. */
    uintptr_t start = (uintptr_t)address & ~(page - 1);
    uintptr_t end = ((uintptr_t)address + size + page - 1) & ~(page - 1);
    struct reservation *r = find(start, NULL);
    if (r == NULL || end > r->base + r->size || !(type & MEM_COMMIT)) {
        pthread_mutex_unlock(&lock);
        errno = ERROR_INVALID_ADDRESS;
        return NULL;
    }
    int failed = mprotect((void *)start, end - start, PROT_READ | PROT_WRITE);
    pthread_mutex_unlock(&lock);
    return failed ? NULL : address;
}

int VirtualFree(void *address, uint32_t size, uint32_t type)
{
    size_t page = page_size();
    struct reservation **link = NULL;
    pthread_mutex_lock(&lock);
    struct reservation *r = find((uintptr_t)address, &link);
    int ok = 0;
    if (type == MEM_RELEASE) {
        /* The whole reservation, from its base address, with size 0. */
        if (r != NULL && size == 0 && r->base == (uintptr_t)address) {
            ok = munmap(address, r->size) == 0;
            *link = r->next;
            free(r);
        } else errno = ERROR_INVALID_PARAMETER;
    } else if (type == MEM_DECOMMIT) {
        /* Drop the pages touching [address, address + size) and make them inaccessible. */
        uintptr_t start = (uintptr_t)address & ~(page - 1);
        uintptr_t end = size ? ((uintptr_t)address + size + page - 1) & ~(page - 1) : (r ? r->base + r->size : 0);
        if (r != NULL && end <= r->base + r->size)
            ok = madvise((void *)start, end - start, MADV_DONTNEED) == 0
              && mprotect((void *)start, end - start, PROT_NONE) == 0;
        else errno = ERROR_INVALID_ADDRESS;
    } else errno = ERROR_INVALID_PARAMETER;
    pthread_mutex_unlock(&lock);
    return ok;
}

/* The pseudo-handle of the calling thread, as Windows returns it. */
void *GetCurrentThread(void) { return (void *)(intptr_t)-2; }

/* Linux gives ordinary threads no higher priority without privileges: accepted and ignored. */
int SetThreadPriority(void *thread, int priority) { (void)thread; (void)priority; return 1; }
