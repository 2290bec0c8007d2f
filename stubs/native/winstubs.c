/* Stand-in for the kernel32.dll entry points that the library calls directly: the process heap
   functions, served by the C heap (each block carries its size and a mark ahead of it), and
   RtlMoveMemory as memmove. Mono loads it through the <dllmap> in each assembly's .dll.config. */
#include <stdint.h>
#include <stdlib.h>
#include <string.h>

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
