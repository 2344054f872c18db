/*
 * Part of the Pocket Outlook stand-in (see poom.c): the device's time zones, by index. Biases are
 * minutes (UTC = local time + bias). A relative change date is the instance (5: the last) of a
 * weekday in a month, at the time of day its date holds; an absolute one is a full date.
 */
#include <stdlib.h>
#include "device.h"

typedef struct {
    const char *standardName, *daylightName;
    int32_t bias, supportsDst;
    int32_t standardAbsolute, standardBias, standardMask, standardInstance, standardMonth;
    double standardDate;
    int32_t daylightAbsolute, daylightBias, daylightMask, daylightInstance, daylightMonth;
    double daylightDate;
} Zone;

#define SUNDAY 1
#define HOUR (1.0 / 24)

static const Zone zones[] = {
    {"Coordinated Universal Time", "Coordinated Universal Time", 0, 0,
     0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0},
    {"New Zealand Standard Time", "New Zealand Daylight Time", -720, 1,
     0, 0, SUNDAY, 1, 4, 3 * HOUR, 0, -60, SUNDAY, 5, 9, 2 * HOUR},
    {"Eastern Standard Time", "Eastern Daylight Time", 300, 1,
     0, 0, SUNDAY, 1, 11, 2 * HOUR, 0, -60, SUNDAY, 2, 3, 2 * HOUR},
    {"Iran Standard Time", "Iran Daylight Time", -210, 1,
     1, 0, 0, 0, 0, 46287.0, 1, -60, 0, 0, 0, 46103.0},
};

int32_t IPOutlookApp_GetTimeZoneFromIndex(Obj *app, int32_t index, Obj **out)
{
    (void)app;
    *out = NULL;
    if (index < 0 || index >= (int32_t)(sizeof zones / sizeof zones[0]))
        return E_INVALIDARG;
    *out = make(K_TIMEZONE);
    (*out)->folder = index;
    return S_OK;
}

#define ZONE_INT(N, F) \
    int32_t ITimeZone_get_##N(Obj *z, int32_t *v) { *v = zones[z->folder].F; return S_OK; }
#define ZONE_DATE(N, F) \
    int32_t ITimeZone_get_##N(Obj *z, double *v) { *v = zones[z->folder].F; return S_OK; }
#define ZONE_NAME(N, F) \
    int32_t ITimeZone_get_##N(Obj *z, uint16_t **v) { *v = u16from8(zones[z->folder].F); return S_OK; }

ZONE_INT(Bias, bias)
ZONE_INT(SupportsDST, supportsDst)
ZONE_NAME(StandardName, standardName)
ZONE_INT(IsStandardAbsoluteDate, standardAbsolute)
ZONE_INT(StandardBias, standardBias)
ZONE_INT(StandardDayOfWeekMask, standardMask)
ZONE_INT(StandardInstance, standardInstance)
ZONE_INT(StandardMonthOfYear, standardMonth)
ZONE_DATE(StandardDate, standardDate)
ZONE_NAME(DaylightName, daylightName)
ZONE_INT(IsDaylightAbsoluteDate, daylightAbsolute)
ZONE_INT(DaylightBias, daylightBias)
ZONE_INT(DaylightDayOfWeekMask, daylightMask)
ZONE_INT(DaylightInstance, daylightInstance)
ZONE_INT(DaylightMonthOfYear, daylightMonth)
ZONE_DATE(DaylightDate, daylightDate)
