/* Stand-in for the Microsoft Access ODBC driver, which can't be had on this machine.
 * Registered as "Microsoft Access Driver (*.mdb)", it turns the connection string's Dbq key
 * into SQLite's Database key and hands the connection to Debian's SQLite ODBC driver, which
 * it is linked against, so that every other SQL* call is the SQLite driver's own. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <string.h>
#include <strings.h>
#include <sql.h>
#include <sqlext.h>

typedef SQLRETURN (*driver_connect_fn)(SQLHDBC, SQLHWND, SQLCHAR *, SQLSMALLINT, SQLCHAR *,
                                       SQLSMALLINT, SQLSMALLINT *, SQLUSMALLINT);

SQLRETURN SQL_API SQLDriverConnect(SQLHDBC dbc, SQLHWND hwnd, SQLCHAR *in, SQLSMALLINT in_len,
                                   SQLCHAR *out, SQLSMALLINT out_max, SQLSMALLINT *out_len,
                                   SQLUSMALLINT completion)
{
    driver_connect_fn sqlite_connect = (driver_connect_fn) dlsym(RTLD_NEXT, "SQLDriverConnect");
    size_t len = in_len == SQL_NTS ? strlen((char *) in) : (size_t) in_len;
    char conn[len + 6]; /* "Database=" is five characters longer than "Dbq=" */
    memcpy(conn, in, len);
    conn[len] = '\0';
    /* Each key=value pair starts the string or follows a ';'. */
    char *key = conn;
    while (key && strncasecmp(key, "Dbq=", 4) != 0) {
        key = strchr(key, ';');
        if (key) key++;
    }
    if (key) {
        memmove(key + 9, key + 4, strlen(key + 4) + 1);
        memcpy(key, "Database=", 9);
    }
    return sqlite_connect(dbc, hwnd, (SQLCHAR *) conn, SQL_NTS, out, out_max, out_len, completion);
}
