/* Windows API stand-in: the time zone and the user's locale, as 013's MELRADEX_LocaleInitialize reads them
 * (kernel32's GetTimeZoneInformation and GetLocaleInfoA) for its date, duration and number formats. */
#include "winapi.h"
#include <string.h>
#include <time.h>
#include <stdio.h>

typedef struct {
    uint16_t wYear, wMonth, wDayOfWeek, wDay, wHour, wMinute, wSecond, wMilliseconds;
} SYSTEMTIME;

typedef struct {
    int32_t Bias;
    WCHAR StandardName[32];
    SYSTEMTIME StandardDate;
    int32_t StandardBias;
    WCHAR DaylightName[32];
    SYSTEMTIME DaylightDate;
    int32_t DaylightBias;
} TIME_ZONE_INFORMATION;

#define TIME_ZONE_ID_UNKNOWN 0
#define TIME_ZONE_ID_STANDARD 1
#define TIME_ZONE_ID_DAYLIGHT 2

/* The zone's standard bias (UTC = local time + bias, in minutes) from the C library's zone, its names, and
 * whether daylight time is in force now; the changeover dates are not given (zeroed), as for a zone without
 * them, and a zone with daylight time has DaylightBias -60. */
DWORD GetTimeZoneInformation(TIME_ZONE_INFORMATION *tzi)
{
    if (tzi == NULL) { set_last_error(ERROR_INVALID_PARAMETER); return (DWORD)-1; }
    memset(tzi, 0, sizeof *tzi);
    tzset();
    time_t now = time(NULL);
    struct tm lt;
    localtime_r(&now, &lt);
    long gmtoff = lt.tm_gmtoff;
    if (lt.tm_isdst > 0) gmtoff -= 3600;
    tzi->Bias = (int32_t)(-gmtoff / 60);
    utf8_to_utf16(tzname[0] ? tzname[0] : "", tzi->StandardName, 32);
    utf8_to_utf16(tzname[1] ? tzname[1] : "", tzi->DaylightName, 32);
    if (!daylight) return TIME_ZONE_ID_UNKNOWN;
    tzi->DaylightBias = -60;
    return lt.tm_isdst > 0 ? TIME_ZONE_ID_DAYLIGHT : TIME_ZONE_ID_STANDARD;
}

/* The user's locale is English (United States), as Windows gives it (LCTYPE values of winnls.h). */
static const char *locale_value(DWORD lctype, char *buf, size_t n)
{
    static const char *abbr_days[7] = { "Mon", "Tue", "Wed", "Thu", "Fri", "Sat", "Sun" };
    switch (lctype & 0xFFFF) {            /* LOCALE_NOUSEROVERRIDE and the like are flags above */
    case 0x0001: return "0409";           /* LOCALE_ILANGUAGE */
    case 0x000E: return ".";              /* LOCALE_SDECIMAL */
    case 0x000F: return ",";              /* LOCALE_STHOUSAND */
    case 0x0011: return "2";              /* LOCALE_IDIGITS */
    case 0x0012: return "1";              /* LOCALE_ILZERO */
    case 0x0019: return "2";              /* LOCALE_ICURRDIGITS */
    case 0x001C: return "0";              /* LOCALE_INEGCURR */
    case 0x001E: return ":";              /* LOCALE_STIME */
    case 0x0023: return "0";              /* LOCALE_ITIME: 12-hour clock */
    case 0x1010: return "1";              /* LOCALE_INEGNUMBER */
    case 0x100C: return "6";              /* LOCALE_IFIRSTDAYOFWEEK: Sunday (0 is Monday) */
    default:
        if ((lctype & 0xFFFF) >= 0x0031 && (lctype & 0xFFFF) <= 0x0037) {   /* LOCALE_SABBREVDAYNAME1..7 */
            snprintf(buf, n, "%s", abbr_days[(lctype & 0xFFFF) - 0x0031]);
            return buf;
        }
        return NULL;
    }
}

/* The ANSI entry: the value and its terminating NUL into lpLCData (cchData characters), returning the
 * characters written with the NUL; cchData 0 asks for the size. ERROR_INSUFFICIENT_BUFFER when it does not
 * fit, ERROR_INVALID_FLAGS (1004) for an LCTYPE the stand-in does not know. */
int GetLocaleInfoA(DWORD locale, DWORD lctype, char *lpLCData, int cchData)
{
    (void)locale;
    char buf[16];
    const char *v = locale_value(lctype, buf, sizeof buf);
    if (v == NULL) { set_last_error(1004); return 0; }
    int need = (int)strlen(v) + 1;
    if (cchData == 0) return need;
    if (lpLCData == NULL || cchData < need) { set_last_error(ERROR_INSUFFICIENT_BUFFER); return 0; }
    memcpy(lpLCData, v, (size_t)need);
    return need;
}
