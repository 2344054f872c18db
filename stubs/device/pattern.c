/*
 * Part of the Pocket Outlook stand-in (see poom.c): recurrence patterns. A pattern's properties
 * are kept on its appointment or task, so the item saves them.
 */
#include <math.h>
#include <stdio.h>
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

/* An end date or a count ends the pattern. */
int32_t IRecurrencePattern_get_Occurrences(Obj *p, int32_t *v)
{
    *v = geti(p->owner, "P.Occurrences");
    return S_OK;
}

int32_t IRecurrencePattern_put_Occurrences(Obj *p, int32_t v)
{
    puti(p->owner, "P.NoEndDate", 0);
    return puti(p->owner, "P.Occurrences", v);
}

int32_t IRecurrencePattern_get_PatternEndDate(Obj *p, double *v)
{
    *v = getd(p->owner, "P.PatternEndDate");
    return S_OK;
}

int32_t IRecurrencePattern_put_PatternEndDate(Obj *p, double *v)
{
    puti(p->owner, "P.NoEndDate", 0);
    return putd(p->owner, "P.PatternEndDate", *v);
}
