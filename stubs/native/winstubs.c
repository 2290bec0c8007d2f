/* Stand-in for the Windows DLL entry points that the library calls directly. kernel32: the
   process heap functions, served by the C heap (each block carries its size and a mark ahead of
   it), and RtlMoveMemory as memmove. shell32: the browse-for-folder dialog, a host program that is
   not rebuilt: it shows nothing and answers at once, this machine's name when computers are
   browsed, else the start folder; item lists and the shell allocator come from the heap above.
   user32: the active and foreground window are the X window that has the input focus.
   Mono loads it through the <dllmap> in each assembly's .dll.config. */
#include <dlfcn.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <unistd.h>

#define HEAP_ZERO_MEMORY 0x8
#define MARK 0x52654e6fUL

typedef struct { size_t size; size_t mark; } header;

static int process_heap;

void *GetProcessHeap(void) { return &process_heap; }

static header *head_of(void *mem) { return mem ? (header *)mem - 1 : NULL; }

void *HeapAlloc(void *heap, int flags, size_t bytes)
{
    header *h = (flags & HEAP_ZERO_MEMORY) ? calloc(1, sizeof(header) + bytes) : malloc(sizeof(header) + bytes);
    if (!h) return NULL;
    h->size = bytes;
    h->mark = MARK;
    return h + 1;
}

int HeapValidate(void *heap, int flags, void *mem)
{
    return mem == NULL || head_of(mem)->mark == MARK;
}

intptr_t HeapSize(void *heap, int flags, void *mem)
{
    return HeapValidate(heap, flags, mem) && mem ? (intptr_t)head_of(mem)->size : -1;
}

int HeapFree(void *heap, int flags, void *mem)
{
    if (!mem) return 1;
    if (!HeapValidate(heap, flags, mem)) return 0;
    head_of(mem)->mark = 0;
    free(head_of(mem));
    return 1;
}

void RtlMoveMemory(void *dst, const void *src, size_t length) { memmove(dst, src, length); }

/* shell32 */

#define BIF_BROWSEFORCOMPUTER 0x1000
#define CSIDL_DESKTOP 0x00
#define CSIDL_NETWORK 0x12

/* An item list: a computer, or a folder with its path. */
typedef struct { int computer; char path[1024]; } item_list;

typedef struct {
    void *hwndOwner; item_list *pidlRoot; char *pszDisplayName; const char *lpszTitle;
    unsigned int ulFlags; void *lpfn; intptr_t lParam; int iImage;
} browse_info;

int SHGetSpecialFolderLocation(void *hwnd, int csidl, item_list **pidl)
{
    const char *home = getenv("HOME");
    *pidl = NULL;
    if (csidl != CSIDL_DESKTOP && csidl != CSIDL_NETWORK) return 0x80070057; /* E_INVALIDARG */
    *pidl = HeapAlloc(NULL, HEAP_ZERO_MEMORY, sizeof(item_list));
    if (csidl == CSIDL_DESKTOP) snprintf((*pidl)->path, sizeof (*pidl)->path, "%s/Desktop", home ? home : "");
    return 0;
}

item_list *SHBrowseForFolder(browse_info *bi)
{
    item_list *result = HeapAlloc(NULL, HEAP_ZERO_MEMORY, sizeof(item_list));
    const char *name;
    if (bi->ulFlags & BIF_BROWSEFORCOMPUTER) {
        result->computer = 1;
        gethostname(bi->pszDisplayName, 260);
        bi->pszDisplayName[259] = 0;
        return result;
    }
    if (bi->pidlRoot) strcpy(result->path, bi->pidlRoot->path);
    name = strrchr(result->path, '/');
    snprintf(bi->pszDisplayName, 260, "%s", name ? name + 1 : result->path);
    return result;
}

/* Fails for a computer, which has no file system path, and leaves the buffer as it was. */
int SHGetPathFromIDList(item_list *pidl, char *path)
{
    if (!pidl || pidl->computer || !pidl->path[0]) return 0;
    strcpy(path, pidl->path);
    return 1;
}

typedef struct malloc_object { const struct malloc_vtable *vtable; } malloc_object;
struct malloc_vtable {
    int (*QueryInterface)(malloc_object *, const unsigned char *, void **);
    unsigned int (*AddRef)(malloc_object *);
    unsigned int (*Release)(malloc_object *);
    void *(*Alloc)(malloc_object *, size_t);
    void *(*Realloc)(malloc_object *, void *, size_t);
    void (*Free)(malloc_object *, void *);
    intptr_t (*GetSize)(malloc_object *, void *);
    int (*DidAlloc)(malloc_object *, void *);
    void (*HeapMinimize)(malloc_object *);
};

/* IUnknown 00000000-0000-0000-C000-000000000046 and IMalloc 00000002-..., as GUID bytes. */
static int malloc_query(malloc_object *self, const unsigned char *iid, void **object)
{
    static const unsigned char tail[12] = { 0, 0, 0, 0, 0xC0, 0, 0, 0, 0, 0, 0, 0x46 };
    if ((iid[0] == 0 || iid[0] == 2) && !iid[1] && !iid[2] && !iid[3] && !memcmp(iid + 4, tail, 12)) {
        *object = self;
        return 0;
    }
    *object = NULL;
    return 0x80004002; /* E_NOINTERFACE */
}
static unsigned int malloc_addref(malloc_object *self) { return 1; }
static void *malloc_alloc(malloc_object *self, size_t cb) { return HeapAlloc(NULL, 0, cb); }
static void *malloc_realloc(malloc_object *self, void *pv, size_t cb)
{
    void *moved = HeapAlloc(NULL, 0, cb);
    if (moved && pv) memcpy(moved, pv, (size_t)HeapSize(NULL, 0, pv) < cb ? (size_t)HeapSize(NULL, 0, pv) : cb);
    HeapFree(NULL, 0, pv);
    return moved;
}
static void malloc_free(malloc_object *self, void *pv) { HeapFree(NULL, 0, pv); }
static intptr_t malloc_size(malloc_object *self, void *pv) { return HeapSize(NULL, 0, pv); }
static int malloc_did(malloc_object *self, void *pv) { return pv && HeapValidate(NULL, 0, pv); }
static void malloc_minimize(malloc_object *self) { }

static const struct malloc_vtable shell_malloc_vtable = {
    malloc_query, malloc_addref, malloc_addref, malloc_alloc, malloc_realloc, malloc_free,
    malloc_size, malloc_did, malloc_minimize
};
static malloc_object shell_malloc = { &shell_malloc_vtable };

int SHGetMalloc(malloc_object **malloc)
{
    *malloc = &shell_malloc;
    return 0;
}

/* user32 */

uintptr_t GetForegroundWindow(void)
{
    static void *display;
    static void *(*open_display)(const char *);
    static int (*get_input_focus)(void *, unsigned long *, int *);
    unsigned long window = 0;
    int revert;
    if (!display) {
        void *x11 = dlopen("libX11.so.6", RTLD_LAZY);
        if (!x11) return 0;
        open_display = (void *(*)(const char *))dlsym(x11, "XOpenDisplay");
        get_input_focus = (int (*)(void *, unsigned long *, int *))dlsym(x11, "XGetInputFocus");
        display = open_display ? open_display(NULL) : NULL;
        if (!display || !get_input_focus) return 0;
    }
    get_input_focus(display, &window, &revert);
    return window > 1 ? window : 0; /* None (0) and PointerRoot (1) are no window */
}

uintptr_t GetActiveWindow(void) { return GetForegroundWindow(); }
