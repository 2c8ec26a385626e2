/* Stand-in for Windows' KERNEL32: the two locale calls that FTHelper.GetListSep makes.
   GetLocaleInfoA answers LOCALE_SLIST only: the list separator of the process's locale,
   ";" where that locale's decimal separator is ",", else ",". */
#include <langinfo.h>
#include <locale.h>
#include <string.h>

#define LOCALE_USER_DEFAULT 0x0400
#define LOCALE_SLIST 12

int GetThreadLocale(void)
{
    return LOCALE_USER_DEFAULT;
}

int GetLocaleInfoA(int locale, int lctype, char *data, int size)
{
    const char *separator = ",";
    locale_t numeric;
    (void)locale;
    if (lctype != LOCALE_SLIST)
        return 0;
    numeric = newlocale(LC_NUMERIC_MASK, "", (locale_t)0);
    if (numeric != (locale_t)0) {
        if (strcmp(nl_langinfo_l(RADIXCHAR, numeric), ",") == 0)
            separator = ";";
        freelocale(numeric);
    }
    if (size == 0)
        return (int)strlen(separator) + 1;
    if (size < (int)strlen(separator) + 1)
        return 0;
    strcpy(data, separator);
    return (int)strlen(separator) + 1;
}
