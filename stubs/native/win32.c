/* Stand-in for the Windows DLL functions that solbeZa declares (kernel32 GetLocalTime and the
 * private-profile INI functions, gdi32 DeleteObject), built by the build into libwin32stand.so
 * and mapped by the dllmap entries in solbeZa.dll.config. */
#include <string.h>
#include <sys/time.h>
#include <time.h>

typedef struct {
    short wYear, wMonth, wDayOfWeek, wDay, wHour, wMinute, wSecond, wMilliseconds;
} SYSTEMTIME;

void GetLocalTime(SYSTEMTIME *st)
{
    struct timeval tv;
    struct tm tmv;
    gettimeofday(&tv, NULL);
    localtime_r(&tv.tv_sec, &tmv);
    st->wYear = (short)(tmv.tm_year + 1900);
    st->wMonth = (short)(tmv.tm_mon + 1);
    st->wDayOfWeek = (short)tmv.tm_wday;
    st->wDay = (short)tmv.tm_mday;
    st->wHour = (short)tmv.tm_hour;
    st->wMinute = (short)tmv.tm_min;
    st->wSecond = (short)tmv.tm_sec;
    st->wMilliseconds = (short)(tv.tv_usec / 1000);
}

/* gdi32: the tools free their cursor bitmaps; nothing is held here. */
int DeleteObject(void *hObject)
{
    (void)hObject;
    return 1;
}
