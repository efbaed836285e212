/*
 * Stand-in for the Microsoft Access ODBC driver: registered in odbcinst.ini as
 * "Microsoft Access Driver (*.mdb)", it hands every call on to Debian's SQLite ODBC driver, so
 * connec00.mdb is an SQLite file here. Only two things differ from a plain hand-on:
 * - SQLDriverConnect adds Database= from the DSN's DBQ (as the Access driver reads DBQ), with
 *   Windows path separators made slashes;
 * - SQLPrepare and SQLExecDirect accept Access's "Delete * From ..." by dropping the "*".
 * SQLITE_ODBC, the SQLite driver's full path, is given when the library is built.
 */
#include <ctype.h>
#include <dlfcn.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sql.h>
#include <sqlext.h>
#include <odbcinst.h>

static void *sqlite_driver(void)
{
    static void *handle;
    if (!handle)
        handle = dlopen(SQLITE_ODBC, RTLD_NOW | RTLD_LOCAL);
    return handle;
}

static void *sqlite_function(const char *name)
{
    void *handle = sqlite_driver();
    return handle ? dlsym(handle, name) : NULL;
}

#define FORWARD(name, params, args)                                      \
    SQLRETURN SQL_API name params                                        \
    {                                                                    \
        static SQLRETURN (SQL_API *real) params;                         \
        if (!real)                                                       \
            real = sqlite_function(#name);                               \
        return real ? real args : SQL_ERROR;                             \
    }

FORWARD(SQLAllocHandle, (SQLSMALLINT t, SQLHANDLE in, SQLHANDLE *out), (t, in, out))
FORWARD(SQLFreeHandle, (SQLSMALLINT t, SQLHANDLE h), (t, h))
FORWARD(SQLSetEnvAttr, (SQLHENV h, SQLINTEGER a, SQLPOINTER v, SQLINTEGER l), (h, a, v, l))
FORWARD(SQLGetEnvAttr, (SQLHENV h, SQLINTEGER a, SQLPOINTER v, SQLINTEGER m, SQLINTEGER *l), (h, a, v, m, l))
FORWARD(SQLSetConnectAttr, (SQLHDBC h, SQLINTEGER a, SQLPOINTER v, SQLINTEGER l), (h, a, v, l))
FORWARD(SQLGetConnectAttr, (SQLHDBC h, SQLINTEGER a, SQLPOINTER v, SQLINTEGER m, SQLINTEGER *l), (h, a, v, m, l))
FORWARD(SQLSetStmtAttr, (SQLHSTMT h, SQLINTEGER a, SQLPOINTER v, SQLINTEGER l), (h, a, v, l))
FORWARD(SQLGetStmtAttr, (SQLHSTMT h, SQLINTEGER a, SQLPOINTER v, SQLINTEGER m, SQLINTEGER *l), (h, a, v, m, l))
FORWARD(SQLDisconnect, (SQLHDBC h), (h))
FORWARD(SQLGetInfo, (SQLHDBC h, SQLUSMALLINT i, SQLPOINTER v, SQLSMALLINT m, SQLSMALLINT *l), (h, i, v, m, l))
FORWARD(SQLGetFunctions, (SQLHDBC h, SQLUSMALLINT f, SQLUSMALLINT *s), (h, f, s))
FORWARD(SQLExecute, (SQLHSTMT h), (h))
FORWARD(SQLNumResultCols, (SQLHSTMT h, SQLSMALLINT *n), (h, n))
FORWARD(SQLDescribeCol, (SQLHSTMT h, SQLUSMALLINT c, SQLCHAR *name, SQLSMALLINT m, SQLSMALLINT *l, SQLSMALLINT *type, SQLULEN *size, SQLSMALLINT *digits, SQLSMALLINT *nullable),
        (h, c, name, m, l, type, size, digits, nullable))
FORWARD(SQLColAttribute, (SQLHSTMT h, SQLUSMALLINT c, SQLUSMALLINT f, SQLPOINTER v, SQLSMALLINT m, SQLSMALLINT *l, SQLLEN *n), (h, c, f, v, m, l, n))
FORWARD(SQLFetch, (SQLHSTMT h), (h))
FORWARD(SQLGetData, (SQLHSTMT h, SQLUSMALLINT c, SQLSMALLINT t, SQLPOINTER v, SQLLEN m, SQLLEN *l), (h, c, t, v, m, l))
FORWARD(SQLBindCol, (SQLHSTMT h, SQLUSMALLINT c, SQLSMALLINT t, SQLPOINTER v, SQLLEN m, SQLLEN *l), (h, c, t, v, m, l))
FORWARD(SQLBindParameter, (SQLHSTMT h, SQLUSMALLINT p, SQLSMALLINT io, SQLSMALLINT ct, SQLSMALLINT st, SQLULEN size, SQLSMALLINT digits, SQLPOINTER v, SQLLEN m, SQLLEN *l),
        (h, p, io, ct, st, size, digits, v, m, l))
FORWARD(SQLRowCount, (SQLHSTMT h, SQLLEN *n), (h, n))
FORWARD(SQLFreeStmt, (SQLHSTMT h, SQLUSMALLINT o), (h, o))
FORWARD(SQLMoreResults, (SQLHSTMT h), (h))
FORWARD(SQLPrimaryKeys, (SQLHSTMT h, SQLCHAR *c, SQLSMALLINT cl, SQLCHAR *s, SQLSMALLINT sl, SQLCHAR *t, SQLSMALLINT tl), (h, c, cl, s, sl, t, tl))
FORWARD(SQLSpecialColumns, (SQLHSTMT h, SQLUSMALLINT i, SQLCHAR *c, SQLSMALLINT cl, SQLCHAR *s, SQLSMALLINT sl, SQLCHAR *t, SQLSMALLINT tl, SQLUSMALLINT scope, SQLUSMALLINT nullable),
        (h, i, c, cl, s, sl, t, tl, scope, nullable))
FORWARD(SQLGetDiagRec, (SQLSMALLINT t, SQLHANDLE h, SQLSMALLINT r, SQLCHAR *state, SQLINTEGER *native, SQLCHAR *text, SQLSMALLINT m, SQLSMALLINT *l),
        (t, h, r, state, native, text, m, l))
FORWARD(SQLGetDiagField, (SQLSMALLINT t, SQLHANDLE h, SQLSMALLINT r, SQLSMALLINT i, SQLPOINTER v, SQLSMALLINT m, SQLSMALLINT *l), (t, h, r, i, v, m, l))
FORWARD(SQLCloseCursor, (SQLHSTMT h), (h))
FORWARD(SQLEndTran, (SQLSMALLINT t, SQLHANDLE h, SQLSMALLINT c), (t, h, c))
FORWARD(SQLNumParams, (SQLHSTMT h, SQLSMALLINT *n), (h, n))
FORWARD(SQLCancel, (SQLHSTMT h), (h))

SQLRETURN SQL_API SQLDriverConnect(SQLHDBC h, SQLHWND w, SQLCHAR *in, SQLSMALLINT inlen, SQLCHAR *out, SQLSMALLINT m, SQLSMALLINT *l, SQLUSMALLINT completion)
{
    static SQLRETURN (SQL_API *real)(SQLHDBC, SQLHWND, SQLCHAR *, SQLSMALLINT, SQLCHAR *, SQLSMALLINT, SQLSMALLINT *, SQLUSMALLINT);
    const char *text = (const char *)in;
    int length = inlen == SQL_NTS ? (int)strlen(text) : inlen;
    char dsn[256] = "", dbq[1024] = "", connect[2048];

    if (!real)
        real = sqlite_function("SQLDriverConnect");
    if (!real)
        return SQL_ERROR;
    for (int i = 0; i < length; i++) {
        if ((i == 0 || text[i - 1] == ';') && length - i > 4 && strncasecmp(text + i, "DSN=", 4) == 0) {
            int end = i + 4;
            while (end < length && text[end] != ';')
                end++;
            snprintf(dsn, sizeof dsn, "%.*s", end - i - 4, text + i + 4);
        }
    }
    if (dsn[0])
        SQLGetPrivateProfileString(dsn, "DBQ", "", dbq, sizeof dbq, "odbc.ini");
    if (!dbq[0])
        return real(h, w, in, inlen, out, m, l, completion);
    for (char *c = dbq; *c; c++)
        if (*c == '\\')
            *c = '/';
    snprintf(connect, sizeof connect, "%.*s;Database=%s", length, text, dbq);
    return real(h, w, (SQLCHAR *)connect, SQL_NTS, out, m, l, completion);
}

/* A copy of the statement, where Access's "Delete * From" reads "Delete From". */
static SQLCHAR *access_statement(SQLCHAR *in, SQLINTEGER inlen)
{
    size_t length = inlen == SQL_NTS ? strlen((const char *)in) : (size_t)inlen;
    char *copy = malloc(length + 1), *c = copy;

    memcpy(copy, in, length);
    copy[length] = '\0';
    while (isspace((unsigned char)*c))
        c++;
    if (strncasecmp(c, "delete", 6) == 0) {
        c += 6;
        while (isspace((unsigned char)*c))
            c++;
        if (*c == '*')
            *c = ' ';
    }
    return (SQLCHAR *)copy;
}

/* Hands the statement on to the SQLite driver's function of that name, in its Access form. */
static SQLRETURN run_statement(const char *name, SQLHSTMT h, SQLCHAR *in, SQLINTEGER inlen)
{
    SQLRETURN (SQL_API *real)(SQLHSTMT, SQLCHAR *, SQLINTEGER) = sqlite_function(name);
    SQLCHAR *statement = access_statement(in, inlen);
    SQLRETURN ret = real ? real(h, statement, SQL_NTS) : SQL_ERROR;

    free(statement);
    return ret;
}

SQLRETURN SQL_API SQLPrepare(SQLHSTMT h, SQLCHAR *in, SQLINTEGER inlen)
{
    return run_statement("SQLPrepare", h, in, inlen);
}

SQLRETURN SQL_API SQLExecDirect(SQLHSTMT h, SQLCHAR *in, SQLINTEGER inlen)
{
    return run_statement("SQLExecDirect", h, in, inlen);
}
