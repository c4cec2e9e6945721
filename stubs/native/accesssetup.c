/* Stands in for the Microsoft Access ODBC driver's setup library (ConfigDSN), on unixODBC. */
#include <string.h>
#include <odbcinst.h>

/* Adds the data source named by DSN= in the null-separated attribute list, with the driver's
   name and every other attribute, to odbc.ini (the system one for ODBC_ADD_SYS_DSN). */
BOOL INSTAPI ConfigDSN(HWND hwndParent, WORD fRequest, LPCSTR lpszDriver, LPCSTR lpszAttributes)
{
    const char *a, *dsn = NULL;
    char key[256];
    UWORD mode;
    BOOL ok;

    if ((fRequest != ODBC_ADD_DSN && fRequest != ODBC_ADD_SYS_DSN) || !lpszDriver || !lpszAttributes)
        return 0;
    for (a = lpszAttributes; *a; a += strlen(a) + 1)
        if (strncasecmp(a, "DSN=", 4) == 0)
            dsn = a + 4;
    if (!dsn || !*dsn)
        return 0;
    SQLGetConfigMode(&mode);
    if (fRequest == ODBC_ADD_SYS_DSN)
        SQLSetConfigMode(ODBC_SYSTEM_DSN);
    ok = SQLWriteDSNToIni(dsn, lpszDriver);
    for (a = lpszAttributes; ok && *a; a += strlen(a) + 1) {
        const char *eq = strchr(a, '=');
        if (!eq || eq == a || eq - a >= (int)sizeof(key) || strncasecmp(a, "DSN=", 4) == 0)
            continue;
        memcpy(key, a, eq - a);
        key[eq - a] = '\0';
        ok = SQLWritePrivateProfileString(dsn, key, eq + 1, "ODBC.INI");
    }
    SQLSetConfigMode(mode);
    return ok;
}
