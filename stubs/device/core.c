/*
 * Stand-in for the Windows Mobile device's coredll: low memory for LocalAlloc (the library keeps
 * handles and pointers in 32 bits), the system information, and the idle timer. Mapped to this
 * library by the dllmap lines in TelvoNix.dll.config and TracksatWM.exe.config.
 */
#define _GNU_SOURCE
#include <errno.h>
#include <stdint.h>
#include <string.h>
#include <sys/mman.h>
#include "device.h"

#define LMEM_ZEROINIT 0x40

/* Each block is its own mapping below 2^31, with its size in front of it. */
void *LocalAlloc(int32_t flags, int32_t bytes)
{
    size_t size = (size_t)bytes + 16;
    char *p = mmap(NULL, size, PROT_READ | PROT_WRITE, MAP_PRIVATE | MAP_ANONYMOUS | MAP_32BIT, -1, 0);
    if (p == MAP_FAILED) {
        errno = ERROR_NOT_ENOUGH_MEMORY;
        return NULL;
    }
    (void)flags; /* fresh mappings are zeroed, so LMEM_ZEROINIT holds always */
    *(size_t *)p = size;
    return p + 16;
}

void *LocalFree(void *mem)
{
    char *p = (char *)mem - 16;
    if (mem == NULL || munmap(p, *(size_t *)p) != 0) {
        errno = ERROR_INVALID_PARAMETER;
        return mem;
    }
    return NULL;
}

typedef struct {
    int32_t wProcessorArchitecture, wReserved, dwPageSize, lpMinimumApplicationAddress,
        lpMaximumApplicationAddress, dwActiveProcessorMask, dwNumberOfProcessors,
        dwProcessorType, dwAllocationGranularity;
    int16_t wProcessorLevel, wProcessorRevision;
} SYSTEM_INFO;

void GetSystemInfo(SYSTEM_INFO *info)
{
    memset(info, 0, sizeof *info);
    info->wProcessorArchitecture = 0; /* PROCESSOR_ARCHITECTURE_INTEL */
    info->dwPageSize = 4096;
    info->dwNumberOfProcessors = 1;
    info->dwProcessorType = 586;
    info->dwAllocationGranularity = 65536;
}

/* Nothing dims this screen, so there is no idle timer to reset. */
void SystemIdleTimerReset(void)
{
}
