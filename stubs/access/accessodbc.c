/*
 * Stand-in for the Access database engine: the ODBC driver "Microsoft Access Driver (*.mdb)" as a
 * thin layer over Debian's SQLite ODBC driver (libsqlite3odbc); the .mdb files here are SQLite files.
 * - SQLDriverConnect takes Dbq= as the database file (backslashes become slashes; a missing file
 *   is not created), opens it for reading only with ReadOnly=1, and loads this same library into
 *   SQLite as an extension, which gives Access's Format(value, pattern) for dates and CDbl(value);
 * - SQLPrepare and SQLExecDirect turn Access's text operator & into SQLite's ||.
 * Every other ODBC function is the SQLite driver's own (this library needs it, so the driver
 * manager finds them through it).
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <sql.h>
#include <sqlext.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sqlite3ext.h>
SQLITE_EXTENSION_INIT1

static void format_fn(sqlite3_context *ctx, int argc, sqlite3_value **argv);

/* ------------------------------------------------------------------ ODBC */

static void *real(const char *name) {
    static void *driver;
    if (!driver) driver = dlopen("libsqlite3odbc.so", RTLD_NOW | RTLD_GLOBAL);
    return driver ? dlsym(driver, name) : NULL;
}

/* The statement with each & outside quotes turned into ||. */
static char *access_sql(const SQLCHAR *sql, SQLINTEGER len) {
    size_t n = len == SQL_NTS ? strlen((const char *)sql) : (size_t)len, i, o = 0;
    char *out = malloc(2 * n + 1), quote = 0;
    for (i = 0; i < n; i++) {
        char c = (char)sql[i];
        if (quote) {
            if (c == quote) quote = 0;
        } else if (c == '\'' || c == '"') {
            quote = c;
        } else if (c == '[') {
            quote = ']';
        } else if (c == '&') {
            out[o++] = '|';
            c = '|';
        }
        out[o++] = c;
    }
    out[o] = 0;
    return out;
}

/* The SQLite driver's SQLPrepare or SQLExecDirect, on the statement turned into SQLite's. */
static SQLRETURN with_access_sql(const char *name, SQLHSTMT stmt, SQLCHAR *sql, SQLINTEGER len) {
    SQLRETURN (*f)(SQLHSTMT, SQLCHAR *, SQLINTEGER) = real(name);
    char *s = access_sql(sql, len);
    SQLRETURN r = f(stmt, (SQLCHAR *)s, SQL_NTS);
    free(s);
    return r;
}

SQLRETURN SQL_API SQLPrepare(SQLHSTMT stmt, SQLCHAR *sql, SQLINTEGER len) {
    return with_access_sql("SQLPrepare", stmt, sql, len);
}

SQLRETURN SQL_API SQLExecDirect(SQLHSTMT stmt, SQLCHAR *sql, SQLINTEGER len) {
    return with_access_sql("SQLExecDirect", stmt, sql, len);
}

SQLRETURN SQL_API SQLDriverConnect(SQLHDBC dbc, SQLHWND hwnd, SQLCHAR *in, SQLSMALLINT inlen, SQLCHAR *out,
                                   SQLSMALLINT outmax, SQLSMALLINT *outlen, SQLUSMALLINT completion) {
    SQLRETURN (*f)(SQLHDBC, SQLHWND, SQLCHAR *, SQLSMALLINT, SQLCHAR *, SQLSMALLINT, SQLSMALLINT *, SQLUSMALLINT) =
        real("SQLDriverConnect");
    size_t n = inlen == SQL_NTS ? strlen((const char *)in) : (size_t)inlen;
    char *attrs = strndup((const char *)in, n), *dbq = "", *p, *save, conn[8192];
    int readonly = 0;
    Dl_info self;
    SQLRETURN r;
    for (p = strtok_r(attrs, ";", &save); p; p = strtok_r(NULL, ";", &save))
        if (!strncasecmp(p, "Dbq=", 4)) dbq = p + 4;
        else if (!strncasecmp(p, "ReadOnly=", 9)) readonly = atoi(p + 9);
    for (p = dbq; *p; p++)
        if (*p == '\\') *p = '/';
    dladdr((void *)format_fn, &self);
    snprintf(conn, sizeof conn, "Database=%s;NoCreat=1;LoadExt=%s;", dbq, self.dli_fname);
    r = f(dbc, hwnd, (SQLCHAR *)conn, SQL_NTS, out, outmax, outlen, SQL_DRIVER_NOPROMPT);
    if (SQL_SUCCEEDED(r) && readonly) {
        SQLRETURN (*alloc)(SQLSMALLINT, SQLHANDLE, SQLHANDLE *) = real("SQLAllocHandle");
        SQLRETURN (*exec)(SQLHSTMT, SQLCHAR *, SQLINTEGER) = real("SQLExecDirect");
        SQLRETURN (*release)(SQLSMALLINT, SQLHANDLE) = real("SQLFreeHandle");
        SQLHSTMT stmt;
        if (SQL_SUCCEEDED(alloc(SQL_HANDLE_STMT, dbc, &stmt))) {
            exec(stmt, (SQLCHAR *)"PRAGMA query_only = 1", SQL_NTS);
            release(SQL_HANDLE_STMT, stmt);
        }
    }
    free(attrs);
    return r;
}

/* ------------------------------------------------------------------ SQLite: Format, CDbl */

/* Format(date, pattern) with Access's date codes: yyyy, yy, mm (month), dd, hh, nn (minutes), ss. */
static void format_fn(sqlite3_context *ctx, int argc, sqlite3_value **argv) {
    const char *v = (const char *)sqlite3_value_text(argv[0]), *f = (const char *)sqlite3_value_text(argv[1]);
    int y = 0, mo = 0, d = 0, h = 0, mi = 0, s = 0;
    char out[256];
    size_t o = 0;
    if (!v) return;
    if (!f || sscanf(v, "%d-%d-%d%*[ T]%d:%d:%d", &y, &mo, &d, &h, &mi, &s) < 3) {
        sqlite3_result_text(ctx, v, -1, SQLITE_TRANSIENT);
        return;
    }
    while (*f && o < sizeof out - 8) {
        if (!strncasecmp(f, "yyyy", 4)) o += sprintf(out + o, "%04d", y), f += 4;
        else if (!strncasecmp(f, "yy", 2)) o += sprintf(out + o, "%02d", y % 100), f += 2;
        else if (!strncasecmp(f, "mm", 2)) o += sprintf(out + o, "%02d", mo), f += 2;
        else if (!strncasecmp(f, "dd", 2)) o += sprintf(out + o, "%02d", d), f += 2;
        else if (!strncasecmp(f, "hh", 2)) o += sprintf(out + o, "%02d", h), f += 2;
        else if (!strncasecmp(f, "nn", 2)) o += sprintf(out + o, "%02d", mi), f += 2;
        else if (!strncasecmp(f, "ss", 2)) o += sprintf(out + o, "%02d", s), f += 2;
        else out[o++] = *f++;
    }
    out[o] = 0;
    sqlite3_result_text(ctx, out, -1, SQLITE_TRANSIENT);
}

/* CDbl(value): the number, or Access's error for Null or a text that is no number. */
static void cdbl_fn(sqlite3_context *ctx, int argc, sqlite3_value **argv) {
    int type = sqlite3_value_numeric_type(argv[0]);
    if (type == SQLITE_INTEGER || type == SQLITE_FLOAT) sqlite3_result_double(ctx, sqlite3_value_double(argv[0]));
    else sqlite3_result_error(ctx, "Data type mismatch in criteria expression.", -1);
}

int sqlite3_accessodbc_init(sqlite3 *db, char **err, const sqlite3_api_routines *api) {
    SQLITE_EXTENSION_INIT2(api);
    sqlite3_create_function(db, "format", 2, SQLITE_UTF8 | SQLITE_DETERMINISTIC, NULL, format_fn, NULL, NULL);
    sqlite3_create_function(db, "cdbl", 1, SQLITE_UTF8 | SQLITE_DETERMINISTIC, NULL, cdbl_fn, NULL, NULL);
    return SQLITE_OK;
}
