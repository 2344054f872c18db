/*
 * Part of the device stand-in (see poom.c): the store's three databases as coredll opens them,
 * and their notifications. Each request registered with CeOpenDatabaseEx gets, for every item
 * of its database that is saved or deleted, a WM_DBNOTIFICATION posted to its window with a
 * CENOTIFICATION in LParam; PeekMessageW hands a window its posted messages.
 */
#include <errno.h>
#include <stdlib.h>
#include <string.h>
#include "device.h"

#define WM_DBNOTIFICATION 0x3FD

typedef struct {
    int32_t dwSize;
    void *hwnd;
    int32_t dwFlags;
    void *hHeap;
    int32_t dwParam;
} CENOTIFYREQUEST;

typedef struct {
    int32_t dwSize, dwParam, uType, guid[4], oid, oidParent;
} CENOTIFICATION;

typedef struct {
    void *hwnd;
    int32_t message;
    intptr_t wParam, lParam;
    int32_t time, x, y;
} MSG;

typedef struct {
    int handle, kind;
    void *hwnd;
    int32_t param;
} Watch;

static const char *const databases[] = {"Appointments Database", "Contacts Database", "Tasks Database"};
static Watch *watches;
static MSG *queue;
static int nwatches, nqueue, lastHandle;

/* Whether a UTF-16 name is the same text as an ASCII one. */
static int same_name(const uint16_t *name, const char *ascii)
{
    while (*ascii && *name == (unsigned char)*ascii)
        name++, ascii++;
    return *name == 0 && *ascii == 0;
}

void *CeOpenDatabaseEx(void *guid, int32_t *oid, const uint16_t *name, int32_t propid, int32_t flags,
                       CENOTIFYREQUEST *request)
{
    (void)guid, (void)propid, (void)flags;
    for (int kind = 1; kind <= 3; kind++)
        if (same_name(name, databases[kind - 1])) {
            *oid = kind;
            watches = realloc(watches, (nwatches + 1) * sizeof(Watch));
            watches[nwatches++] = (Watch){++lastHandle, kind, request->hwnd, request->dwParam};
            return (void *)(intptr_t)lastHandle;
        }
    errno = ERROR_FILE_NOT_FOUND;
    return NULL;
}

int32_t CloseHandle(void *handle)
{
    for (int n = 0; n < nwatches; n++)
        if (watches[n].handle == (intptr_t)handle) {
            watches[n] = watches[--nwatches];
            return 1;
        }
    errno = ERROR_INVALID_HANDLE;
    return 0;
}

int32_t CeFreeNotification(void *request, void *notification)
{
    (void)request;
    return LocalFree(notification) == NULL;
}

/* Called by the store when an item is created, changed or deleted. */
void notify(Obj *o, int32_t type)
{
    for (int n = 0; n < nwatches; n++)
        if (watches[n].kind == o->kind) {
            CENOTIFICATION *note = LocalAlloc(0x40, sizeof *note);
            *note = (CENOTIFICATION){sizeof *note, watches[n].param, type, {0}, o->oid, watches[n].kind, };
            queue = realloc(queue, (nqueue + 1) * sizeof(MSG));
            queue[nqueue++] = (MSG){watches[n].hwnd, WM_DBNOTIFICATION, 0, (intptr_t)note, 0, 0, 0};
        }
}

/* Gives the window's oldest posted message, and takes it off the queue when remove is set. */
int32_t PeekMessageW(MSG *msg, void *hwnd, int32_t min, int32_t max, int32_t remove)
{
    (void)min, (void)max;
    for (int n = 0; n < nqueue; n++)
        if (queue[n].hwnd == hwnd) {
            *msg = queue[n];
            if (remove)
                memmove(&queue[n], &queue[n + 1], (--nqueue - n) * sizeof(MSG));
            return 1;
        }
    return 0;
}
