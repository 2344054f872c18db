/*
 * Part of the Pocket Outlook stand-in (see poom.c): recurrence patterns, their occurrences and an
 * appointment's exceptions. A pattern's properties are kept on its appointment or task.
 */
#include <math.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>
#include "device.h"

static int32_t get_pattern(Obj *o, Obj **out)
{
    if (!geti(o, "IsRecurring")) {
        /* A new pattern repeats daily, from the item's start, with no end. */
        puti(o, "IsRecurring", 1);
        puti(o, "P.RecurrenceType", 0);
        puti(o, "P.Interval", 1);
        puti(o, "P.NoEndDate", 1);
        double start = o->kind == ITEM_APPOINTMENT ? getd(o, "Start") : getd(o, "StartDate");
        putd(o, "P.PatternStartDate", floor(start));
        putd(o, "P.StartTime", start);
        putd(o, "P.EndTime", getd(o, "End"));
        puti(o, "P.Duration", geti(o, "Duration"));
    }
    *out = make(K_PATTERN);
    (*out)->owner = addref(o);
    return S_OK;
}

int32_t IAppointment_GetRecurrencePattern(Obj *o, Obj **out) { return get_pattern(o, out); }
int32_t ITask_GetRecurrencePattern(Obj *o, Obj **out) { return get_pattern(o, out); }
int32_t IAppointment_ClearRecurrencePattern(Obj *o) { return puti(o, "IsRecurring", 0); }
int32_t ITask_ClearRecurrencePattern(Obj *o) { return puti(o, "IsRecurring", 0); }

#define PAT_INT(N) \
    int32_t IRecurrencePattern_get_##N(Obj *p, int32_t *v) { *v = geti(p->owner, "P." #N); return S_OK; } \
    int32_t IRecurrencePattern_put_##N(Obj *p, int32_t v) { return puti(p->owner, "P." #N, v); }
#define PAT_DATE(N) \
    int32_t IRecurrencePattern_get_##N(Obj *p, double *v) { *v = getd(p->owner, "P." #N); return S_OK; } \
    int32_t IRecurrencePattern_put_##N(Obj *p, double *v) { return putd(p->owner, "P." #N, *v); }

PAT_INT(RecurrenceType)
PAT_INT(Interval)
PAT_INT(DayOfWeekMask)
PAT_INT(DayOfMonth)
PAT_INT(Instance)
PAT_INT(MonthOfYear)
PAT_INT(Duration)
PAT_INT(NoEndDate)
PAT_DATE(PatternStartDate)
PAT_DATE(StartTime)
PAT_DATE(EndTime)

/* ---- occurrences ---- */

static struct tm day_tm(int day)
{
    time_t t = (time_t)(day - 25569) * 86400;
    struct tm tm;
    gmtime_r(&t, &tm);
    return tm;
}

/* Whether the pattern's rule, without its end, falls on the given day. */
static int matches(Obj *o, int day)
{
    int start = (int)floor(getd(o, "P.PatternStartDate"));
    int interval = geti(o, "P.Interval") > 0 ? geti(o, "P.Interval") : 1;
    int weekday = (day + 6) % 7; /* OLE day 0 was a Saturday */
    int onday = (geti(o, "P.DayOfWeekMask") >> weekday) & 1;
    struct tm d = day_tm(day), s = day_tm(start);
    int months = (d.tm_year - s.tm_year) * 12 + d.tm_mon - s.tm_mon;
    int instance = (d.tm_mday - 1) / 7 + 1;
    int nth = instance == geti(o, "P.Instance") ||
              (geti(o, "P.Instance") == 5 && day_tm(day + 7).tm_mon != d.tm_mon);
    if (day < start)
        return 0;
    switch (geti(o, "P.RecurrenceType")) {
    case 0: return (day - start) % interval == 0;
    case 1: return onday && ((day - weekday) / 7 - (start - (start + 6) % 7) / 7) % interval == 0;
    case 2: return d.tm_mday == geti(o, "P.DayOfMonth") && months % interval == 0;
    case 3: return onday && nth && months % interval == 0;
    case 5: return d.tm_mon + 1 == geti(o, "P.MonthOfYear") && d.tm_mday == geti(o, "P.DayOfMonth");
    case 6: return d.tm_mon + 1 == geti(o, "P.MonthOfYear") && onday && nth;
    default: return 0;
    }
}

/* From the start: how many occurrences fall up to day until, or (n > 0) the n-th one's day. */
static int walk(Obj *o, int until, int n)
{
    int count = 0;
    for (int day = (int)floor(getd(o, "P.PatternStartDate")); day <= until; day++)
        if (matches(o, day) && ++count == n)
            return day;
    return n ? -1 : count;
}

static int has_end_date(Obj *o)
{
    double end = getd(o, "P.PatternEndDate");
    return end != DATE_NONE && end != 0;
}

static int occurs(Obj *o, int day)
{
    if (!geti(o, "IsRecurring") || !matches(o, day))
        return 0;
    if (geti(o, "P.NoEndDate"))
        return 1;
    if (geti(o, "P.Occurrences") > 0 && walk(o, day, 0) > geti(o, "P.Occurrences"))
        return 0;
    return !has_end_date(o) || day <= floor(getd(o, "P.PatternEndDate"));
}

/* An end date or a count ends the pattern; each gives the other. */
int32_t IRecurrencePattern_get_Occurrences(Obj *p, int32_t *v)
{
    Obj *o = p->owner;
    *v = geti(o, "P.Occurrences");
    if (*v == 0 && has_end_date(o))
        *v = walk(o, (int)floor(getd(o, "P.PatternEndDate")), 0);
    return S_OK;
}

int32_t IRecurrencePattern_put_Occurrences(Obj *p, int32_t v)
{
    puti(p->owner, "P.NoEndDate", 0);
    putd(p->owner, "P.PatternEndDate", DATE_NONE);
    return puti(p->owner, "P.Occurrences", v);
}

int32_t IRecurrencePattern_get_PatternEndDate(Obj *p, double *v)
{
    Obj *o = p->owner;
    *v = getd(o, "P.PatternEndDate");
    if (!has_end_date(o) && geti(o, "P.Occurrences") > 0) {
        int start = (int)floor(getd(o, "P.PatternStartDate"));
        *v = walk(o, start + 100 * 366, geti(o, "P.Occurrences"));
    }
    return S_OK;
}

int32_t IRecurrencePattern_put_PatternEndDate(Obj *p, double *v)
{
    puti(p->owner, "P.NoEndDate", 0);
    puti(p->owner, "P.Occurrences", 0);
    return putd(p->owner, "P.PatternEndDate", *v);
}

/* The occurrence on a day of the pattern: a copy of the appointment at that day. */
int32_t IRecurrencePattern_GetOccurrence(Obj *p, double *date, Obj **out)
{
    Obj *o = p->owner;
    int day = (int)floor(*date);
    double start = getd(o, "Start");
    *out = NULL;
    if (o->kind != ITEM_APPOINTMENT || !occurs(o, day))
        return E_INVALIDARG;
    Obj *c = copy(o);
    c->owner = addref(o);
    c->oid = o->oid;
    c->original = day + (start - floor(start));
    putd(c, "Start", c->original);
    putd(c, "End", c->original + geti(o, "Duration") / 1440.0);
    c->dirty = 0;
    *out = c;
    return S_OK;
}

/* ---- exceptions: changed and deleted occurrences ---- */

void add_exception(Obj *o, double original, int deleted)
{
    int n = 0;
    while (n < o->nexc && o->exc[n].d != original)
        n++;
    if (n == o->nexc) {
        o->exc = realloc(o->exc, (o->nexc + 1) * sizeof(Prop));
        memset(&o->exc[o->nexc++], 0, sizeof(Prop));
        o->exc[n].d = original;
    }
    o->exc[n].i = deleted;
}

int32_t IRecurrencePattern_get_Exceptions(Obj *p, Obj **out)
{
    *out = make(K_EXCEPTIONS);
    (*out)->owner = addref(p->owner);
    return S_OK;
}

int32_t IExceptions_get_Count(Obj *e, int32_t *count)
{
    *count = e->owner->nexc;
    return S_OK;
}

int32_t IExceptions_Item(Obj *e, int32_t index, Obj **out)
{
    if (index < 0 || index >= e->owner->nexc)
        return E_INVALIDARG;
    *out = make(K_EXCEPTION);
    putd(*out, "OriginalDate", e->owner->exc[index].d);
    puti(*out, "Deleted", e->owner->exc[index].i);
    return S_OK;
}

int32_t IException_get_Deleted(Obj *x, int32_t *deleted)
{
    *deleted = geti(x, "Deleted");
    return S_OK;
}

int32_t IException_get_OriginalDate(Obj *x, double *date)
{
    *date = getd(x, "OriginalDate");
    return S_OK;
}
