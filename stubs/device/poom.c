/*
 * Stand-in for Pocket Outlook on the Windows Mobile device (the flat functions of poomlib.dll
 * that TelvoNix declares): an in-memory store with the default folders, whose items keep every
 * property the library reads and writes. An item gets its Oid on its first Save and leaves the
 * store on Delete. Display shows a saved, unchanged item by printing it to standard output, the
 * screen of this device; when DEVICE_STORE_LOG names a file, each saved item is also written
 * there as one line, so that a run can read what was stored.
 */
#define _GNU_SOURCE
#include <math.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>
#include "device.h"

/* ---- objects, properties and strings ---- */

static Prop *find(Obj *o, const char *name, int create)
{
    for (int n = 0; n < o->nprops; n++)
        if (strcmp(o->props[n].name, name) == 0)
            return &o->props[n];
    if (!create)
        return NULL;
    o->props = realloc(o->props, (o->nprops + 1) * sizeof(Prop));
    Prop *p = &o->props[o->nprops++];
    memset(p, 0, sizeof *p);
    p->name = strdup(name);
    return p;
}

static size_t u16len(const uint16_t *s)
{
    size_t n = 0;
    while (s && s[n])
        n++;
    return n;
}

uint16_t *u16dup(const uint16_t *s)
{
    size_t n = u16len(s);
    uint16_t *d = malloc((n + 1) * 2);
    if (n)
        memcpy(d, s, n * 2);
    d[n] = 0;
    return d;
}

/* UTF-8 (from Ansi Declares and the stand-in's own text) to UTF-16. */
uint16_t *u16from8(const char *s)
{
    size_t n = strlen(s), k = 0;
    uint16_t *d = malloc((n + 1) * 2);
    for (const unsigned char *p = (const unsigned char *)s; *p;) {
        uint32_t c = *p++;
        if (c >= 0xE0 && p[0] && p[1]) {
            c = ((c & 0x0F) << 12) | ((p[0] & 0x3F) << 6) | (p[1] & 0x3F);
            p += 2;
        } else if (c >= 0xC0 && p[0]) {
            c = ((c & 0x1F) << 6) | (p[0] & 0x3F);
            p += 1;
        }
        d[k++] = (uint16_t)c;
    }
    d[k] = 0;
    return d;
}

static void print8(FILE *f, const uint16_t *s)
{
    for (; s && *s; s++) {
        uint16_t c = *s;
        if (c < 0x80)
            fputc(c, f);
        else if (c < 0x800)
            fprintf(f, "%c%c", 0xC0 | (c >> 6), 0x80 | (c & 0x3F));
        else
            fprintf(f, "%c%c%c", 0xE0 | (c >> 12), 0x80 | ((c >> 6) & 0x3F), 0x80 | (c & 0x3F));
    }
}

Obj *make(int kind)
{
    Obj *o = calloc(1, sizeof *o);
    o->kind = kind;
    o->refs = 1;
    return o;
}

Obj *addref(Obj *o)
{
    __atomic_add_fetch(&o->refs, 1, __ATOMIC_SEQ_CST);
    return o;
}

int32_t PocketOutlook_ReleaseCOMPtr(Obj *o)
{
    if (o == NULL || __atomic_sub_fetch(&o->refs, 1, __ATOMIC_SEQ_CST) > 0)
        return S_OK;
    for (int n = 0; n < o->nprops; n++) {
        free(o->props[n].name);
        free(o->props[n].s);
    }
    for (int n = 0; n < o->nnames; n++)
        free(o->names[n]);
    free(o->props);
    free(o->names);
    free(o->exc);
    free(o->text);
    if (o->owner)
        PocketOutlook_ReleaseCOMPtr(o->owner);
    free(o);
    return S_OK;
}

void BSTR_SysFreeString(uint16_t *s)
{
    free(s);
}

int32_t geti(Obj *o, const char *name)
{
    Prop *p = find(o, name, 0);
    return p ? p->i : 0;
}

double getd(Obj *o, const char *name)
{
    Prop *p = find(o, name, 0);
    return p ? p->d : DATE_NONE;
}

int32_t puti(Obj *o, const char *name, int32_t v)
{
    Prop *p = find(o, name, 1);
    p->type = 'i';
    p->i = v;
    o->dirty = 1;
    return S_OK;
}

int32_t putd(Obj *o, const char *name, double v)
{
    Prop *p = find(o, name, 1);
    p->type = 'd';
    p->d = v;
    o->dirty = 1;
    return S_OK;
}

static int32_t puts16(Obj *o, const char *name, uint16_t *v)
{
    Prop *p = find(o, name, 1);
    free(p->s);
    p->type = 's';
    p->s = v;
    o->dirty = 1;
    return S_OK;
}

static int32_t gets16(Obj *o, const char *name, uint16_t **out)
{
    Prop *p = find(o, name, 0);
    *out = u16dup(p ? p->s : NULL);
    return S_OK;
}

/* Blobs come as the library lays them out (count, then a pointer at offset 8) and go back as
 * the 32-bit device lays them out (count, then a LocalAlloc pointer at offset 4). */
static int32_t put_blob(Obj *o, const uint8_t *blob)
{
    int32_t count = *(const int32_t *)blob;
    const void *data = *(void *const *)(blob + 8);
    Prop *p = find(o, "BodyInk", 1);
    free(p->s);
    p->type = 'b';
    p->i = count;
    p->s = malloc(count > 0 ? count : 1);
    if (count > 0)
        memcpy(p->s, data, count);
    o->dirty = 1;
    return S_OK;
}

static int32_t get_blob(Obj *o, uint8_t *blob)
{
    Prop *p = find(o, "BodyInk", 0);
    int32_t count = p ? p->i : 0;
    void *data = count > 0 ? LocalAlloc(0x40, count) : NULL;
    if (count > 0)
        memcpy(data, p->s, count);
    *(int32_t *)blob = count;
    *(uint32_t *)(blob + 4) = (uint32_t)(uintptr_t)data;
    return S_OK;
}

double ole_now(void)
{
    time_t t = time(NULL);
    struct tm tm;
    localtime_r(&t, &tm);
    return (double)(t + tm.tm_gmtoff) / 86400.0 + 25569.0;
}

/* ---- the store ---- */

static Obj **store;
static int nstore, lastOid;

static const char *kind_name(int kind)
{
    switch (kind) {
    case ITEM_APPOINTMENT: return "Appointment";
    case ITEM_CONTACT: return "Contact";
    case ITEM_TASK: return "Task";
    default: return "City";
    }
}

/* Writes an item: its kind, Oid and properties, each after sep. */
static void write_item(FILE *f, Obj *o, const char *sep)
{
    fprintf(f, "%s %d", kind_name(o->kind), o->oid);
    for (int n = 0; n < o->nprops; n++) {
        Prop *p = &o->props[n];
        fprintf(f, "%s%s=", sep, p->name);
        if (p->type == 'i')
            fprintf(f, "%d", p->i);
        else if (p->type == 's')
            print8(f, p->s);
        else if (p->type == 'b')
            fprintf(f, "%d bytes", p->i);
        else if (p->d == DATE_NONE)
            fprintf(f, "none");
        else {
            char text[32];
            time_t t = (time_t)llround((p->d - 25569.0) * 86400.0);
            struct tm tm;
            gmtime_r(&t, &tm);
            strftime(text, sizeof text, "%Y-%m-%d %H:%M", &tm);
            fputs(text, f);
        }
    }
    for (int n = 0; n < o->nnames; n++) {
        fprintf(f, "%sRecipient=", sep);
        print8(f, o->names[n]);
    }
    fputc('\n', f);
}

int32_t item_save(Obj *o)
{
    if (o->owner) { /* a changed occurrence */
        add_exception(o->owner, o->original, 0);
        o->dirty = 0;
        notify(o->owner, DB_CEOID_CHANGED);
        return S_OK;
    }
    int created = o->oid == 0;
    if (created) {
        o->oid = ++lastOid;
        store = realloc(store, (nstore + 1) * sizeof(Obj *));
        store[nstore++] = addref(o);
    }
    o->dirty = 0;
    notify(o, created ? DB_CEOID_CREATED : DB_CEOID_CHANGED);
    const char *log = getenv("DEVICE_STORE_LOG");
    FILE *f = log ? fopen(log, "a") : NULL;
    if (f) {
        write_item(f, o, "\t");
        fclose(f);
    }
    return S_OK;
}

int32_t item_delete(Obj *o)
{
    if (o->owner) { /* a deleted occurrence */
        add_exception(o->owner, o->original, 1);
        notify(o->owner, DB_CEOID_CHANGED);
        return S_OK;
    }
    for (int n = 0; n < nstore; n++)
        if (store[n] == o) {
            memmove(&store[n], &store[n + 1], (nstore - n - 1) * sizeof(Obj *));
            nstore--;
            notify(o, DB_CEOID_RECORD_DELETED);
            o->oid = 0;
            PocketOutlook_ReleaseCOMPtr(o);
            return S_OK;
        }
    return E_INVALIDARG;
}

/* A copy keeps every property and is new: no Oid until it is saved. */
Obj *copy(Obj *o)
{
    Obj *c = make(o->kind);
    c->folder = o->folder;
    for (int n = 0; n < o->nprops; n++) {
        Prop *p = find(c, o->props[n].name, 1), *q = &o->props[n];
        p->type = q->type;
        p->i = q->i;
        p->d = q->d;
        if (q->type == 'b') {
            p->s = malloc(q->i > 0 ? q->i : 1);
            memcpy(p->s, q->s, q->i);
        } else if (q->s)
            p->s = u16dup(q->s);
    }
    for (int n = 0; n < o->nnames; n++) {
        c->names = realloc(c->names, (c->nnames + 1) * sizeof(uint16_t *));
        c->names[c->nnames++] = u16dup(o->names[n]);
    }
    c->dirty = 1;
    return c;
}

/* Only a saved item that has not changed since can be shown. */
static int32_t display(Obj *o)
{
    if (o->oid == 0 || o->dirty)
        return E_INVALIDARG;
    write_item(stdout, o, "\n  ");
    fflush(stdout);
    return S_OK;
}

/* ---- the session and its folders ---- */

static Obj *homeCity, *visitingCity;
static int32_t currentCity;

int32_t IPOutlookApp_Create(Obj **app)
{
    *app = make(K_APP);
    return S_OK;
}

int32_t IPOutlookApp_Logon(Obj *app, int32_t hwnd)
{
    (void)app, (void)hwnd;
    return S_OK;
}

int32_t IPOutlookApp_Logoff(Obj *app)
{
    (void)app;
    return S_OK;
}

int32_t IPOutlookApp_get_Version(Obj *app, uint16_t **version)
{
    (void)app;
    *version = u16from8("2.0");
    return S_OK;
}

int32_t IPOutlookApp_get_OutlookCompatible(Obj *app, int32_t *compatible)
{
    (void)app;
    *compatible = 1;
    return S_OK;
}

static int32_t put_city(Obj **slot, Obj *city)
{
    addref(city);
    if (*slot)
        PocketOutlook_ReleaseCOMPtr(*slot);
    *slot = city;
    return S_OK;
}

int32_t IPOutlookApp_put_HomeCity(Obj *app, Obj *city)
{
    (void)app;
    return put_city(&homeCity, city);
}

int32_t IPOutlookApp_put_VisitingCity(Obj *app, Obj *city)
{
    (void)app;
    return put_city(&visitingCity, city);
}

int32_t IPOutlookApp_get_CurrentCityIndex(Obj *app, int32_t *index)
{
    (void)app;
    *index = currentCity;
    return S_OK;
}

int32_t IPOutlookApp_put_CurrentCityIndex(Obj *app, int32_t index)
{
    (void)app;
    if (index != 0 && index != 1)
        return E_INVALIDARG;
    currentCity = index;
    return S_OK;
}

/* Folder ids and the kind of item each holds. */
static int folder_item(int folder)
{
    switch (folder) {
    case 9: return ITEM_APPOINTMENT;
    case 10: return ITEM_CONTACT;
    case 13: return ITEM_TASK;
    case 101: return ITEM_CITY;
    default: return 0;
    }
}

int32_t IPOutlookApp_GetDefaultFolder(Obj *app, int32_t folder, Obj **out)
{
    (void)app;
    *out = NULL;
    if (folder == 102) {
        *out = make(K_INFRARED);
        return S_OK;
    }
    if (!folder_item(folder))
        return E_INVALIDARG;
    *out = make(K_FOLDER);
    (*out)->folder = folder;
    return S_OK;
}

int32_t IFolder_get_DefaultItemType(Obj *folder, int32_t *type)
{
    *type = folder_item(folder->folder);
    return S_OK;
}

int32_t IFolder_get_Items(Obj *folder, Obj **items)
{
    *items = make(K_ITEMS);
    (*items)->folder = folder->folder;
    return S_OK;
}

int32_t IPOutlookItemCollection_Add(Obj *items, Obj **item)
{
    *item = make(folder_item(items->folder));
    (*item)->folder = items->folder;
    return S_OK;
}

/* ---- the items' properties ---- */

#define INT_GET(T, N) \
    int32_t T##_get_##N(Obj *o, int32_t *v) { *v = geti(o, #N); return S_OK; }
#define INT_PROP(T, N) INT_GET(T, N) \
    int32_t T##_put_##N(Obj *o, int32_t v) { return puti(o, #N, v); }
#define DATE_GET(T, N) \
    int32_t T##_get_##N(Obj *o, double *v) { *v = getd(o, #N); return S_OK; }
#define DATE_PROP(T, N) DATE_GET(T, N) \
    int32_t T##_put_##N(Obj *o, double *v) { return putd(o, #N, *v); }
/* ByRef Unicode Declares hand over a pointer to the pointer to the UTF-16 string, ByVal LPWStr
 * parameters the pointer itself. */
#define WSTR_PROP(T, N) \
    int32_t T##_get_##N(Obj *o, uint16_t **v) { return gets16(o, #N, v); } \
    int32_t T##_put_##N(Obj *o, uint16_t **v) { return puts16(o, #N, u16dup(*v)); }
#define LPWSTR_PROP(T, N) \
    int32_t T##_get_##N(Obj *o, uint16_t **v) { return gets16(o, #N, v); } \
    int32_t T##_put_##N(Obj *o, const uint16_t *v) { return puts16(o, #N, u16dup(v)); }
#define ITEM_OPS(T) \
    int32_t T##_Save(Obj *o) { return item_save(o); } \
    int32_t T##_Delete(Obj *o) { return item_delete(o); } \
    int32_t T##_Copy(Obj *o, Obj **c) { *c = copy(o); return S_OK; }
#define SHOWN_ITEM_OPS(T) ITEM_OPS(T) \
    int32_t T##_Display(Obj *o) { return display(o); } \
    int32_t T##_get_Oid(Obj *o, int32_t *v) { *v = o->oid; return S_OK; } \
    int32_t T##_get_BodyInk(Obj *o, uint8_t *b) { return get_blob(o, b); } \
    int32_t T##_put_BodyInk(Obj *o, uint8_t *b) { return put_blob(o, b); }

/* Appointments: End follows Start and Duration, Duration follows End. */
SHOWN_ITEM_OPS(IAppointment)
WSTR_PROP(IAppointment, Subject)
WSTR_PROP(IAppointment, Location)
WSTR_PROP(IAppointment, Categories)
WSTR_PROP(IAppointment, Body)
WSTR_PROP(IAppointment, ReminderSoundFile)
INT_PROP(IAppointment, AllDayEvent)
INT_PROP(IAppointment, BusyStatus)
INT_PROP(IAppointment, ReminderOptions)
INT_PROP(IAppointment, ReminderSet)
INT_PROP(IAppointment, Sensitivity)
INT_PROP(IAppointment, ReminderMinutesBeforeStart)
INT_GET(IAppointment, Duration)
DATE_GET(IAppointment, Start)
DATE_GET(IAppointment, End)
INT_GET(IAppointment, IsRecurring)

int32_t IAppointment_put_Start(Obj *o, double *start)
{
    putd(o, "Start", *start);
    return putd(o, "End", *start + geti(o, "Duration") / 1440.0);
}

int32_t IAppointment_put_Duration(Obj *o, int32_t minutes)
{
    puti(o, "Duration", minutes);
    return putd(o, "End", getd(o, "Start") + minutes / 1440.0);
}

int32_t IAppointment_put_End(Obj *o, double *end)
{
    putd(o, "End", *end);
    return puti(o, "Duration", (int32_t)lround((*end - getd(o, "Start")) * 1440.0));
}

int32_t IAppointment_get_MeetingStatus(Obj *o, int32_t *status)
{
    *status = o->nnames > 0;
    return S_OK;
}

/* Send and Cancel tell the recipients, on this device's screen. */
static int32_t tell(Obj *o, const char *what)
{
    Prop *subject = find(o, "Subject", 0);
    printf("%s: ", what);
    print8(stdout, subject ? subject->s : NULL);
    for (int n = 0; n < o->nnames; n++) {
        fputs(n ? ", " : " to ", stdout);
        print8(stdout, o->names[n]);
    }
    putchar('\n');
    fflush(stdout);
    return S_OK;
}

int32_t IAppointment_Send(Obj *o)
{
    return tell(o, "Meeting request");
}

int32_t IAppointment_Cancel(Obj *o)
{
    return tell(o, "Meeting cancelled");
}

/* Recipients: the appointment keeps their names. */
int32_t IAppointment_get_Recipients(Obj *o, Obj **recipients)
{
    *recipients = make(K_RECIPIENTS);
    (*recipients)->owner = addref(o);
    return S_OK;
}

int32_t IRecipients_get_Count(Obj *r, int32_t *count)
{
    *count = r->owner->nnames;
    return S_OK;
}

static Obj *recipient(const uint16_t *name)
{
    Obj *o = make(K_RECIPIENT);
    o->text = u16dup(name);
    return o;
}

int32_t IRecipients_Add(Obj *r, const char *name, Obj **out)
{
    Obj *o = r->owner;
    o->names = realloc(o->names, (o->nnames + 1) * sizeof(uint16_t *));
    o->names[o->nnames++] = u16from8(name);
    o->dirty = 1;
    *out = recipient(o->names[o->nnames - 1]);
    return S_OK;
}

int32_t IRecipients_Item(Obj *r, int32_t index, Obj **out)
{
    if (index < 0 || index >= r->owner->nnames)
        return E_INVALIDARG;
    *out = recipient(r->owner->names[index]);
    return S_OK;
}

int32_t IRecipients_Remove(Obj *r, int32_t index)
{
    Obj *o = r->owner;
    if (index < 0 || index >= o->nnames)
        return E_INVALIDARG;
    free(o->names[index]);
    memmove(&o->names[index], &o->names[index + 1], (o->nnames - index - 1) * sizeof(uint16_t *));
    o->nnames--;
    o->dirty = 1;
    return S_OK;
}

int32_t IRecipient_get_Name(Obj *r, uint16_t **name)
{
    *name = u16dup(r->text);
    return S_OK;
}

/* Contacts. */
SHOWN_ITEM_OPS(IContact)
DATE_PROP(IContact, Birthday)
DATE_PROP(IContact, Anniversary)
WSTR_PROP(IContact, Body)
WSTR_PROP(IContact, FileAs)
WSTR_PROP(IContact, Title)
WSTR_PROP(IContact, FirstName)
WSTR_PROP(IContact, MiddleName)
WSTR_PROP(IContact, LastName)
WSTR_PROP(IContact, Suffix)
WSTR_PROP(IContact, JobTitle)
WSTR_PROP(IContact, Department)
WSTR_PROP(IContact, CompanyName)
WSTR_PROP(IContact, OfficeLocation)
WSTR_PROP(IContact, Categories)
WSTR_PROP(IContact, WebPage)
WSTR_PROP(IContact, Spouse)
WSTR_PROP(IContact, Children)
WSTR_PROP(IContact, AssistantName)
WSTR_PROP(IContact, AssistantTelephoneNumber)
WSTR_PROP(IContact, BusinessTelephoneNumber)
WSTR_PROP(IContact, Business2TelephoneNumber)
WSTR_PROP(IContact, BusinessFaxNumber)
WSTR_PROP(IContact, HomeTelephoneNumber)
WSTR_PROP(IContact, Home2TelephoneNumber)
WSTR_PROP(IContact, HomeFaxNumber)
WSTR_PROP(IContact, MobileTelephoneNumber)
WSTR_PROP(IContact, CarTelephoneNumber)
WSTR_PROP(IContact, RadioTelephoneNumber)
WSTR_PROP(IContact, PagerNumber)
WSTR_PROP(IContact, Email1Address)
WSTR_PROP(IContact, Email2Address)
WSTR_PROP(IContact, Email3Address)
WSTR_PROP(IContact, HomeAddressStreet)
WSTR_PROP(IContact, HomeAddressCity)
WSTR_PROP(IContact, HomeAddressState)
WSTR_PROP(IContact, HomeAddressPostalCode)
WSTR_PROP(IContact, HomeAddressCountry)
WSTR_PROP(IContact, BusinessAddressStreet)
WSTR_PROP(IContact, BusinessAddressCity)
WSTR_PROP(IContact, BusinessAddressState)
WSTR_PROP(IContact, BusinessAddressPostalCode)
WSTR_PROP(IContact, BusinessAddressCountry)
WSTR_PROP(IContact, OtherAddressStreet)
WSTR_PROP(IContact, OtherAddressCity)
WSTR_PROP(IContact, OtherAddressState)
WSTR_PROP(IContact, OtherAddressPostalCode)
WSTR_PROP(IContact, OtherAddressCountry)
WSTR_PROP(IContact, YomiCompanyName)
WSTR_PROP(IContact, YomiFirstName)
WSTR_PROP(IContact, YomiLastName)

/* Tasks: completing one dates it today. */
SHOWN_ITEM_OPS(ITask)
LPWSTR_PROP(ITask, Subject)
LPWSTR_PROP(ITask, Categories)
LPWSTR_PROP(ITask, Body)
LPWSTR_PROP(ITask, ReminderSoundFile)
DATE_PROP(ITask, StartDate)
DATE_PROP(ITask, DueDate)
DATE_PROP(ITask, ReminderTime)
DATE_GET(ITask, DateCompleted)
INT_PROP(ITask, Importance)
INT_PROP(ITask, Sensitivity)
INT_PROP(ITask, TeamTask)
INT_PROP(ITask, ReminderSet)
INT_PROP(ITask, ReminderOptions)
INT_GET(ITask, Complete)
INT_GET(ITask, IsRecurring)

int32_t ITask_put_Complete(Obj *o, int32_t complete)
{
    putd(o, "DateCompleted", complete ? floor(ole_now()) : DATE_NONE);
    return puti(o, "Complete", complete);
}

/* Cities: none of them is in ROM here. */
ITEM_OPS(ICity)
LPWSTR_PROP(ICity, Name)
LPWSTR_PROP(ICity, Country)
LPWSTR_PROP(ICity, AirportCode)
LPWSTR_PROP(ICity, CountryPhoneCode)
LPWSTR_PROP(ICity, AreaCode)
INT_PROP(ICity, Longitude)
INT_PROP(ICity, Latitude)
INT_PROP(ICity, TimezoneIndex)
INT_GET(ICity, InROM)

/* ---- infrared: the port is a loopback, so what is sent comes back in ---- */

static Obj **outbox, **port;
static int noutbox, nport;

int32_t IFolder_AddItemToInfraredFolder(Obj *folder, int32_t type, Obj *item)
{
    (void)folder;
    if (type != item->kind)
        return E_INVALIDARG;
    outbox = realloc(outbox, (noutbox + 1) * sizeof(Obj *));
    outbox[noutbox++] = copy(item);
    return S_OK;
}

int32_t IFolder_SendToInfrared(Obj *folder)
{
    (void)folder;
    port = realloc(port, (nport + noutbox) * sizeof(Obj *));
    memcpy(&port[nport], outbox, noutbox * sizeof(Obj *));
    nport += noutbox;
    noutbox = 0;
    return S_OK;
}

/* Items beamed in are added to the store as new items. */
int32_t IPOutlookApp_ReceiveFromInfrared(Obj *app)
{
    (void)app;
    for (int n = 0; n < nport; n++) {
        item_save(port[n]);
        printf("Received %s %d\n", kind_name(port[n]->kind), port[n]->oid);
        PocketOutlook_ReleaseCOMPtr(port[n]);
    }
    fflush(stdout);
    nport = 0;
    return S_OK;
}
