/* Stand-in for the Microsoft Text Driver ("Microsoft Text-Treiber (*.txt; *.csv)"), which these
 * Linux machines lack.
 *
 * An ODBC driver for unixODBC. SQLDriverConnect takes dbq=<folder>, loads every .txt and .csv file
 * of that folder into a fresh temporary SQLite database as a table named by its file name (column
 * names from the header row or from the file's section of the folder's schema.ini; column types
 * from schema.ini or guessed from the values, as the Microsoft driver does), and connects Debian's
 * SQLite ODBC driver (libsqliteodbc) to that database. Every other call goes to that driver
 * unchanged, with its own handles, except that SQLExecDirect and SQLPrepare first rewrite the two
 * forms of the Microsoft driver's SQL that SQLite reads otherwise: FROM/JOIN name.ext ->
 * [name.ext] and LEN( -> LENGTH(. Build: make -C stubs/TextDriver
 */
#define _GNU_SOURCE
#include <sql.h>
#include <sqlext.h>
#include <sqlite3.h>
#include <ctype.h>
#include <dirent.h>
#include <dlfcn.h>
#include <pthread.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/stat.h>
#include <unistd.h>

#ifndef SQLITEODBC
#define SQLITEODBC "/usr/lib/x86_64-linux-gnu/odbc/libsqlite3odbc.so"
#endif

/* ---------------------------------------------------------------- the SQLite ODBC driver */

static void *real(const char *name)
{
    static void *lib;
    if (!lib) {
        const char *p = getenv("TEXTDRIVER_SQLITEODBC");
        if (!(lib = dlopen(p && *p ? p : SQLITEODBC, RTLD_NOW | RTLD_LOCAL)) &&
            !(lib = dlopen("libsqlite3odbc.so", RTLD_NOW | RTLD_LOCAL))) {
            fprintf(stderr, "textdriver: cannot load the SQLite ODBC driver: %s\n", dlerror());
            return NULL;
        }
    }
    return dlsym(lib, name);
}

/* Looks up the SQLite driver's entry point `name` once, as real_fn. */
#define REAL(name) static typeof(&name) real_fn; \
    if (!real_fn && !(real_fn = (typeof(&name)) real(#name))) return SQL_ERROR;

/* An entry point handed on unchanged. */
#define F(name, params, args) SQLRETURN SQL_API name params { REAL(name) return real_fn args; }

F(SQLAllocConnect, (SQLHENV a, SQLHDBC *b), (a, b))
F(SQLAllocEnv, (SQLHENV *a), (a))
F(SQLAllocHandle, (SQLSMALLINT a, SQLHANDLE b, SQLHANDLE *c), (a, b, c))
F(SQLAllocStmt, (SQLHDBC a, SQLHSTMT *b), (a, b))
F(SQLBindCol, (SQLHSTMT a, SQLUSMALLINT b, SQLSMALLINT c, SQLPOINTER d, SQLLEN e, SQLLEN *f), (a, b, c, d, e, f))
F(SQLBindParam, (SQLHSTMT a, SQLUSMALLINT b, SQLSMALLINT c, SQLSMALLINT d, SQLULEN e, SQLSMALLINT f, SQLPOINTER g, SQLLEN *h), (a, b, c, d, e, f, g, h))
F(SQLBindParameter, (SQLHSTMT a, SQLUSMALLINT b, SQLSMALLINT c, SQLSMALLINT d, SQLSMALLINT e, SQLULEN f, SQLSMALLINT g, SQLPOINTER h, SQLLEN i, SQLLEN *j), (a, b, c, d, e, f, g, h, i, j))
F(SQLBrowseConnect, (SQLHDBC a, SQLCHAR *b, SQLSMALLINT c, SQLCHAR *d, SQLSMALLINT e, SQLSMALLINT *f), (a, b, c, d, e, f))
F(SQLBulkOperations, (SQLHSTMT a, SQLSMALLINT b), (a, b))
F(SQLCancel, (SQLHSTMT a), (a))
F(SQLCloseCursor, (SQLHSTMT a), (a))
F(SQLColAttribute, (SQLHSTMT a, SQLUSMALLINT b, SQLUSMALLINT c, SQLPOINTER d, SQLSMALLINT e, SQLSMALLINT *f, SQLLEN *g), (a, b, c, d, e, f, g))
F(SQLColAttributes, (SQLHSTMT a, SQLUSMALLINT b, SQLUSMALLINT c, SQLPOINTER d, SQLSMALLINT e, SQLSMALLINT *f, SQLLEN *g), (a, b, c, d, e, f, g))
F(SQLColumnPrivileges, (SQLHSTMT a, SQLCHAR *b, SQLSMALLINT c, SQLCHAR *d, SQLSMALLINT e, SQLCHAR *f, SQLSMALLINT g, SQLCHAR *h, SQLSMALLINT i), (a, b, c, d, e, f, g, h, i))
F(SQLColumns, (SQLHSTMT a, SQLCHAR *b, SQLSMALLINT c, SQLCHAR *d, SQLSMALLINT e, SQLCHAR *f, SQLSMALLINT g, SQLCHAR *h, SQLSMALLINT i), (a, b, c, d, e, f, g, h, i))
F(SQLConnect, (SQLHDBC a, SQLCHAR *b, SQLSMALLINT c, SQLCHAR *d, SQLSMALLINT e, SQLCHAR *f, SQLSMALLINT g), (a, b, c, d, e, f, g))
F(SQLCopyDesc, (SQLHDESC a, SQLHDESC b), (a, b))
F(SQLDescribeCol, (SQLHSTMT a, SQLUSMALLINT b, SQLCHAR *c, SQLSMALLINT d, SQLSMALLINT *e, SQLSMALLINT *f, SQLULEN *g, SQLSMALLINT *h, SQLSMALLINT *i), (a, b, c, d, e, f, g, h, i))
F(SQLDescribeParam, (SQLHSTMT a, SQLUSMALLINT b, SQLSMALLINT *c, SQLULEN *d, SQLSMALLINT *e, SQLSMALLINT *f), (a, b, c, d, e, f))
F(SQLEndTran, (SQLSMALLINT a, SQLHANDLE b, SQLSMALLINT c), (a, b, c))
F(SQLError, (SQLHENV a, SQLHDBC b, SQLHSTMT c, SQLCHAR *d, SQLINTEGER *e, SQLCHAR *f, SQLSMALLINT g, SQLSMALLINT *h), (a, b, c, d, e, f, g, h))
F(SQLExecute, (SQLHSTMT a), (a))
F(SQLExtendedFetch, (SQLHSTMT a, SQLUSMALLINT b, SQLLEN c, SQLULEN *d, SQLUSMALLINT *e), (a, b, c, d, e))
F(SQLFetch, (SQLHSTMT a), (a))
F(SQLFetchScroll, (SQLHSTMT a, SQLSMALLINT b, SQLLEN c), (a, b, c))
F(SQLForeignKeys, (SQLHSTMT a, SQLCHAR *b, SQLSMALLINT c, SQLCHAR *d, SQLSMALLINT e, SQLCHAR *f, SQLSMALLINT g, SQLCHAR *h, SQLSMALLINT i, SQLCHAR *j, SQLSMALLINT k, SQLCHAR *l, SQLSMALLINT m), (a, b, c, d, e, f, g, h, i, j, k, l, m))
F(SQLFreeConnect, (SQLHDBC a), (a))
F(SQLFreeEnv, (SQLHENV a), (a))
F(SQLFreeHandle, (SQLSMALLINT a, SQLHANDLE b), (a, b))
F(SQLFreeStmt, (SQLHSTMT a, SQLUSMALLINT b), (a, b))
F(SQLGetConnectAttr, (SQLHDBC a, SQLINTEGER b, SQLPOINTER c, SQLINTEGER d, SQLINTEGER *e), (a, b, c, d, e))
F(SQLGetConnectOption, (SQLHDBC a, SQLUSMALLINT b, SQLPOINTER c), (a, b, c))
F(SQLGetCursorName, (SQLHSTMT a, SQLCHAR *b, SQLSMALLINT c, SQLSMALLINT *d), (a, b, c, d))
F(SQLGetData, (SQLHSTMT a, SQLUSMALLINT b, SQLSMALLINT c, SQLPOINTER d, SQLLEN e, SQLLEN *f), (a, b, c, d, e, f))
F(SQLGetDescField, (SQLHDESC a, SQLSMALLINT b, SQLSMALLINT c, SQLPOINTER d, SQLINTEGER e, SQLINTEGER *f), (a, b, c, d, e, f))
F(SQLGetDescRec, (SQLHDESC a, SQLSMALLINT b, SQLCHAR *c, SQLSMALLINT d, SQLSMALLINT *e, SQLSMALLINT *f, SQLSMALLINT *g, SQLLEN *h, SQLSMALLINT *i, SQLSMALLINT *j, SQLSMALLINT *k), (a, b, c, d, e, f, g, h, i, j, k))
F(SQLGetDiagField, (SQLSMALLINT a, SQLHANDLE b, SQLSMALLINT c, SQLSMALLINT d, SQLPOINTER e, SQLSMALLINT f, SQLSMALLINT *g), (a, b, c, d, e, f, g))
F(SQLGetDiagRec, (SQLSMALLINT a, SQLHANDLE b, SQLSMALLINT c, SQLCHAR *d, SQLINTEGER *e, SQLCHAR *f, SQLSMALLINT g, SQLSMALLINT *h), (a, b, c, d, e, f, g, h))
F(SQLGetEnvAttr, (SQLHENV a, SQLINTEGER b, SQLPOINTER c, SQLINTEGER d, SQLINTEGER *e), (a, b, c, d, e))
F(SQLGetFunctions, (SQLHDBC a, SQLUSMALLINT b, SQLUSMALLINT *c), (a, b, c))
F(SQLGetInfo, (SQLHDBC a, SQLUSMALLINT b, SQLPOINTER c, SQLSMALLINT d, SQLSMALLINT *e), (a, b, c, d, e))
F(SQLGetStmtAttr, (SQLHSTMT a, SQLINTEGER b, SQLPOINTER c, SQLINTEGER d, SQLINTEGER *e), (a, b, c, d, e))
F(SQLGetStmtOption, (SQLHSTMT a, SQLUSMALLINT b, SQLPOINTER c), (a, b, c))
F(SQLGetTypeInfo, (SQLHSTMT a, SQLSMALLINT b), (a, b))
F(SQLMoreResults, (SQLHSTMT a), (a))
F(SQLNativeSql, (SQLHDBC a, SQLCHAR *b, SQLINTEGER c, SQLCHAR *d, SQLINTEGER e, SQLINTEGER *f), (a, b, c, d, e, f))
F(SQLNumParams, (SQLHSTMT a, SQLSMALLINT *b), (a, b))
F(SQLNumResultCols, (SQLHSTMT a, SQLSMALLINT *b), (a, b))
F(SQLParamData, (SQLHSTMT a, SQLPOINTER *b), (a, b))
F(SQLParamOptions, (SQLHSTMT a, SQLULEN b, SQLULEN *c), (a, b, c))
F(SQLPrimaryKeys, (SQLHSTMT a, SQLCHAR *b, SQLSMALLINT c, SQLCHAR *d, SQLSMALLINT e, SQLCHAR *f, SQLSMALLINT g), (a, b, c, d, e, f, g))
F(SQLProcedureColumns, (SQLHSTMT a, SQLCHAR *b, SQLSMALLINT c, SQLCHAR *d, SQLSMALLINT e, SQLCHAR *f, SQLSMALLINT g, SQLCHAR *h, SQLSMALLINT i), (a, b, c, d, e, f, g, h, i))
F(SQLProcedures, (SQLHSTMT a, SQLCHAR *b, SQLSMALLINT c, SQLCHAR *d, SQLSMALLINT e, SQLCHAR *f, SQLSMALLINT g), (a, b, c, d, e, f, g))
F(SQLPutData, (SQLHSTMT a, SQLPOINTER b, SQLLEN c), (a, b, c))
F(SQLRowCount, (SQLHSTMT a, SQLLEN *b), (a, b))
F(SQLSetConnectAttr, (SQLHDBC a, SQLINTEGER b, SQLPOINTER c, SQLINTEGER d), (a, b, c, d))
F(SQLSetConnectOption, (SQLHDBC a, SQLUSMALLINT b, SQLULEN c), (a, b, c))
F(SQLSetCursorName, (SQLHSTMT a, SQLCHAR *b, SQLSMALLINT c), (a, b, c))
F(SQLSetDescField, (SQLHDESC a, SQLSMALLINT b, SQLSMALLINT c, SQLPOINTER d, SQLINTEGER e), (a, b, c, d, e))
F(SQLSetDescRec, (SQLHDESC a, SQLSMALLINT b, SQLSMALLINT c, SQLSMALLINT d, SQLLEN e, SQLSMALLINT f, SQLSMALLINT g, SQLPOINTER h, SQLLEN *i, SQLLEN *j), (a, b, c, d, e, f, g, h, i, j))
F(SQLSetEnvAttr, (SQLHENV a, SQLINTEGER b, SQLPOINTER c, SQLINTEGER d), (a, b, c, d))
F(SQLSetParam, (SQLHSTMT a, SQLUSMALLINT b, SQLSMALLINT c, SQLSMALLINT d, SQLULEN e, SQLSMALLINT f, SQLPOINTER g, SQLLEN *h), (a, b, c, d, e, f, g, h))
F(SQLSetPos, (SQLHSTMT a, SQLSETPOSIROW b, SQLUSMALLINT c, SQLUSMALLINT d), (a, b, c, d))
F(SQLSetScrollOptions, (SQLHSTMT a, SQLUSMALLINT b, SQLLEN c, SQLUSMALLINT d), (a, b, c, d))
F(SQLSetStmtAttr, (SQLHSTMT a, SQLINTEGER b, SQLPOINTER c, SQLINTEGER d), (a, b, c, d))
F(SQLSetStmtOption, (SQLHSTMT a, SQLUSMALLINT b, SQLULEN c), (a, b, c))
F(SQLSpecialColumns, (SQLHSTMT a, SQLUSMALLINT b, SQLCHAR *c, SQLSMALLINT d, SQLCHAR *e, SQLSMALLINT f, SQLCHAR *g, SQLSMALLINT h, SQLUSMALLINT i, SQLUSMALLINT j), (a, b, c, d, e, f, g, h, i, j))
F(SQLStatistics, (SQLHSTMT a, SQLCHAR *b, SQLSMALLINT c, SQLCHAR *d, SQLSMALLINT e, SQLCHAR *f, SQLSMALLINT g, SQLUSMALLINT h, SQLUSMALLINT i), (a, b, c, d, e, f, g, h, i))
F(SQLTablePrivileges, (SQLHSTMT a, SQLCHAR *b, SQLSMALLINT c, SQLCHAR *d, SQLSMALLINT e, SQLCHAR *f, SQLSMALLINT g), (a, b, c, d, e, f, g))
F(SQLTables, (SQLHSTMT a, SQLCHAR *b, SQLSMALLINT c, SQLCHAR *d, SQLSMALLINT e, SQLCHAR *f, SQLSMALLINT g, SQLCHAR *h, SQLSMALLINT i), (a, b, c, d, e, f, g, h, i))
F(SQLTransact, (SQLHENV a, SQLHDBC b, SQLUSMALLINT c), (a, b, c))

/* ---------------------------------------------------------------- reading the text files */

/* Text that is not UTF-8 (s, n bytes), read as Windows-1252 (the Microsoft driver's ANSI default;
 * also what unixODBC hands on for SQL text it could not convert), as a new UTF-8 string; NULL when
 * s is UTF-8 already. */
static char *to_utf8(const unsigned char *s, size_t n, size_t *len)
{
    static const unsigned short cp1252[32] = {
        0x20AC, 0xFFFD, 0x201A, 0x0192, 0x201E, 0x2026, 0x2020, 0x2021, 0x02C6, 0x2030, 0x0160,
        0x2039, 0x0152, 0xFFFD, 0x017D, 0xFFFD, 0xFFFD, 0x2018, 0x2019, 0x201C, 0x201D, 0x2022,
        0x2013, 0x2014, 0x02DC, 0x2122, 0x0161, 0x203A, 0x0153, 0xFFFD, 0x017E, 0x0178};
    size_t i = 0;
    while (i < n) {
        int k = s[i] < 0x80 ? 0 : (s[i] & 0xE0) == 0xC0 ? 1 : (s[i] & 0xF0) == 0xE0 ? 2
              : (s[i] & 0xF8) == 0xF0 ? 3 : -1, j = 1;
        if (k < 0 || i + k >= n + !k) break;
        while (j <= k && (s[i + j] & 0xC0) == 0x80) j++;
        if (j <= k) break;
        i += k + 1;
    }
    if (i >= n) return NULL;
    unsigned char *u = malloc(3 * n + 2), *w = u;
    for (i = 0; i < n; i++) {
        unsigned c = s[i] >= 0x80 && s[i] < 0xA0 ? cp1252[s[i] - 0x80] : s[i];
        if (c < 0x80) *w++ = c;
        else if (c < 0x800) { *w++ = 0xC0 | c >> 6; *w++ = 0x80 | (c & 0x3F); }
        else { *w++ = 0xE0 | c >> 12; *w++ = 0x80 | (c >> 6 & 0x3F); *w++ = 0x80 | (c & 0x3F); }
    }
    *w = 0;
    *len = w - u;
    return (char *)u;
}

/* Reads a whole file as UTF-8 text without a byte order mark; NUL-terminated, one spare byte. */
static char *slurp(const char *path, size_t *len)
{
    FILE *fp = fopen(path, "rb");
    if (!fp) return NULL;
    fseek(fp, 0, SEEK_END);
    long n = ftell(fp);
    rewind(fp);
    char *s = n >= 0 ? malloc(n + 2) : NULL, *u;
    if (!s || fread(s, 1, n, fp) != (size_t)n) { fclose(fp); free(s); return NULL; }
    fclose(fp);
    s[n] = 0;
    if (n >= 3 && !memcmp(s, "\xEF\xBB\xBF", 3)) memmove(s, s + 3, (n -= 3) + 1);
    *len = n;
    if ((u = to_utf8((unsigned char *)s, n, len))) { free(s); s = u; }
    return s;
}

/* Splits the next record of the text at *pp into fields, in place: fields are separated by delim,
 * double quotes are honoured ("" inside them is one quote), blanks around a field are dropped and
 * an empty field is NULL. Blank lines are skipped. Returns 0 at the end of the text. */
static int next_row(char **pp, char *end, char delim, char ***fields, int *nf, int *cap)
{
    char *p = *pp, c;
    while (p < end && (*p == '\n' || *p == '\r')) p++;
    if (p >= end) return 0;
    *nf = 0;
    do {
        while (p < end && (*p == ' ' || (*p == '\t' && delim != '\t'))) p++;
        char *start = p, *w = p, *keep = p;
        if (p < end && *p == '"') {
            for (p++; p < end; *w++ = *p++)
                if (*p == '"' && !(p + 1 < end && p[1] == '"' && (p++, 1))) { p++; break; }
            keep = w;
        }
        while (p < end && *p != delim && *p != '\n' && *p != '\r') *w++ = *p++;
        while (w > keep && (w[-1] == ' ' || (w[-1] == '\t' && delim != '\t'))) w--;
        c = p < end ? *p : '\n';
        if (*nf == *cap) *fields = realloc(*fields, (*cap = *cap * 2 + 16) * sizeof(char *));
        (*fields)[(*nf)++] = w > start ? start : NULL;
        *w = 0;
        if (p < end) p++;
    } while (c == delim);
    *pp = p;
    return 1;
}

/* ---------------------------------------------------------------- column types */

/* The declared SQLite types, chosen for what the SQLite ODBC driver reports and Mono then returns:
 * String, String, Int32, Double, DateTime, Boolean. (It has no type that Mono reads as Decimal.)
 * Text compares without regard to case, as in the Microsoft driver. */
enum { T_TEXT, T_MEMO, T_INT, T_REAL, T_DATE, T_BIT };
static const char *const decl[] = {"VARCHAR(%d) COLLATE NOCASE", "TEXT COLLATE NOCASE", "INTEGER",
                                   "DOUBLE", "DATETIME", "BIT"};

/* A schema.ini type name (Jet's names and their older synonyms). */
static int ini_type(const char *t)
{
    static const struct { const char *name; int type; } map[] = {
        {"Text", T_TEXT}, {"Char", T_TEXT}, {"Memo", T_MEMO}, {"LongChar", T_MEMO},
        {"Integer", T_INT}, {"Long", T_INT}, {"Short", T_INT}, {"Byte", T_INT},
        {"Double", T_REAL}, {"Single", T_REAL}, {"Float", T_REAL}, {"Currency", T_REAL},
        {"DateTime", T_DATE}, {"Date", T_DATE}, {"Bit", T_BIT}};
    for (size_t i = 0; i < sizeof map / sizeof *map; i++)
        if (!strcasecmp(t, map[i].name)) return map[i].type;
    return T_TEXT;
}

/* A whole number that fits the Microsoft driver's Long (32 bits). */
static int parse_int(const char *s, sqlite3_int64 *v)
{
    char *e;
    if (!*s || isspace((unsigned char)*s)) return 0;
    long long x = strtoll(s, &e, 10);
    if (*e || e == s || !isdigit((unsigned char)e[-1]) || x < -2147483648LL || x > 2147483647LL) return 0;
    *v = x;
    return 1;
}

static int digits(const char **p, int max, int *v)
{
    int k = 0;
    for (*v = 0; k < max && isdigit((unsigned char)**p); k++) *v = *v * 10 + *(*p)++ - '0';
    return k;
}

/* A date M/d/yyyy or yyyy-M-d, optionally followed by a time H:mm[:ss] [AM|PM]; written to out as
 * yyyy-mm-dd hh:mm:ss, the form the SQLite ODBC driver returns as SQL_TIMESTAMP. */
static int parse_date(const char *s, char *out)
{
    static const int mdays[] = {31, 29, 31, 30, 31, 30, 31, 31, 30, 31, 30, 31};
    int y, m, d, H = 0, M = 0, S = 0;
    const char *p = s;
    if (!(digits(&p, 2, &m) && *p++ == '/' && digits(&p, 2, &d) && *p++ == '/' && digits(&p, 4, &y) == 4)) {
        p = s;
        if (!(digits(&p, 4, &y) == 4 && *p++ == '-' && digits(&p, 2, &m) && *p++ == '-' && digits(&p, 2, &d)))
            return 0;
    }
    if (*p == ' ' || *p == 'T') {
        while (*++p == ' ') ;
        if (!(digits(&p, 2, &H) && *p++ == ':' && digits(&p, 2, &M) == 2)) return 0;
        if (*p == ':' && (p++, digits(&p, 2, &S) != 2)) return 0;
        while (*p == ' ') p++;
        int pm = !strncasecmp(p, "PM", 2);
        if (pm || !strncasecmp(p, "AM", 2)) {
            if (H < 1 || H > 12) return 0;
            H = H % 12 + (pm ? 12 : 0);
            p += 2;
        }
    }
    if (*p || m < 1 || m > 12 || d < 1 || d > mdays[m - 1] || y < 100 || H > 23 || M > 59 || S > 59 ||
        (m == 2 && d == 29 && (y % 4 || (y % 100 == 0 && y % 400))))
        return 0;
    sprintf(out, "%04d-%02d-%02d %02d:%02d:%02d", y, m, d, H, M, S);
    return 1;
}

/* Binds one field as its column's type; a value that is not of that type is NULL, as with the
 * Microsoft driver. */
static void bind_value(sqlite3_stmt *st, int i, int type, const char *s)
{
    sqlite3_int64 v;
    char buf[32], *e;
    double x;
    if (!s) { sqlite3_bind_null(st, i); return; }
    switch (type) {
    case T_INT:
        if (parse_int(s, &v)) sqlite3_bind_int64(st, i, v); else sqlite3_bind_null(st, i);
        break;
    case T_DATE:
        if (parse_date(s, buf)) sqlite3_bind_text(st, i, buf, -1, SQLITE_TRANSIENT); else sqlite3_bind_null(st, i);
        break;
    case T_REAL: {
        char t[64], *w = t;
        for (; *s && w < t + sizeof t - 1; s++) if (*s != '$' && *s != ',') *w++ = *s;
        *w = 0;
        x = strtod(t, &e);
        if (*t && !*e) sqlite3_bind_double(st, i, x); else sqlite3_bind_null(st, i);
        break; }
    case T_BIT:
        sqlite3_bind_int(st, i, !strcasecmp(s, "true") || !strcasecmp(s, "yes") || (parse_int(s, &v) && v));
        break;
    default:
        sqlite3_bind_text(st, i, s, -1, SQLITE_STATIC);
    }
}

/* ---------------------------------------------------------------- schema.ini */

#define MAXCOLS 1024
struct spec { int header; char delim; int ncols; char *names[MAXCOLS]; int types[MAXCOLS]; };

/* Reads the section [file] of schema.ini (ini: its text, or NULL): ColNameHeader, Format
 * (CSVDelimited, TabDelimited, Delimited(c)) and ColN=Name [Type [Width n]]. */
static void read_spec(const char *ini, const char *file, struct spec *sp)
{
    memset(sp, 0, sizeof *sp);
    sp->header = 1;
    sp->delim = ',';
    int in = 0;
    for (const char *p = ini; p && *p; p = strchr(p, '\n') ? strchr(p, '\n') + 1 : "") {
        char line[2048], *l = line, *e;
        size_t n = strcspn(p, "\r\n");
        snprintf(line, sizeof line, "%.*s", (int)n, p);
        while (isspace((unsigned char)*l)) l++;
        for (e = l + strlen(l); e > l && isspace((unsigned char)e[-1]); ) *--e = 0;
        if (*l == '[') {
            if ((e = strrchr(l, ']'))) *e = 0;
            in = !strcasecmp(l + 1, file);
            continue;
        }
        char *v = strchr(l, '=');
        if (!in || !v) continue;
        for (e = v, *v++ = 0; e > l && isspace((unsigned char)e[-1]); ) *--e = 0;
        while (isspace((unsigned char)*v)) v++;
        int k;
        if (!strcasecmp(l, "ColNameHeader")) sp->header = !strcasecmp(v, "True");
        else if (!strcasecmp(l, "Format"))
            sp->delim = !strncasecmp(v, "Tab", 3) ? '\t' : !strncasecmp(v, "Delimited(", 10) && v[10] ? v[10] : ',';
        else if (!strncasecmp(l, "Col", 3) && (k = atoi(l + 3)) >= 1 && k <= MAXCOLS) {
            char *name = v, *t;
            if (*v == '"' || *v == '[') {
                t = strchr(v + 1, *v == '"' ? '"' : ']');
                name = v + 1;
                if (t) *t++ = 0; else t = v + strlen(v);
            } else {
                t = v + strcspn(v, " \t");
                if (*t) *t++ = 0;
            }
            while (isspace((unsigned char)*t)) t++;
            t[strcspn(t, " \t")] = 0;
            free(sp->names[k - 1]);
            sp->names[k - 1] = strdup(name);
            sp->types[k - 1] = *t ? ini_type(t) : -1;
            if (k > sp->ncols) sp->ncols = k;
        }
    }
}

/* ---------------------------------------------------------------- loading a folder */

/* Loads one text file as the table named by its file name. */
static void load_table(sqlite3 *db, const char *dir, const char *file, const char *ini)
{
    struct spec sp;
    size_t len;
    char *path = sqlite3_mprintf("%s/%s", dir, file), *text = slurp(path, &len), *p = text;
    char ***rows = NULL, **f = NULL;
    int *nf = NULL, nrows = 0, cap = 0, fcap = 0, n, ncols, i, j;
    sqlite3_free(path);
    if (!text) { fprintf(stderr, "textdriver: cannot read %s/%s\n", dir, file); return; }
    read_spec(ini, file, &sp);
    while (next_row(&p, text + len, sp.delim, &f, &n, &fcap)) {
        for (i = 0; i < n && !f[i]; i++) ;
        if (i == n) continue;                           /* a line of empty fields */
        if (nrows == cap) {
            rows = realloc(rows, (cap = cap * 2 + 64) * sizeof *rows);
            nf = realloc(nf, cap * sizeof *nf);
        }
        rows[nrows] = memcpy(malloc(n * sizeof *f), f, n * sizeof *f);
        nf[nrows++] = n;
    }
    int first = sp.header && nrows > 0;                 /* the row of column names */
    for (ncols = sp.ncols, i = 0; i < nrows; i++) if (nf[i] > ncols) ncols = nf[i];
    if (ncols > MAXCOLS) ncols = MAXCOLS;
    if (ncols < 1) ncols = 1;                           /* an empty file: one column, no rows */

    sqlite3_str *sql = sqlite3_str_new(db);
    sqlite3_str_appendf(sql, "CREATE TABLE \"%w\" (", file);
    char **names = calloc(ncols + 1, sizeof *names);
    int *types = calloc(ncols + 1, sizeof *types);
    for (i = 0; i < ncols; i++) {
        const char *name = sp.names[i] ? sp.names[i] : first && i < nf[0] ? rows[0][i] : NULL;
        for (j = 0; name && j < i; j++) if (!strcasecmp(name, names[j])) name = NULL;
        char fname[16];
        snprintf(fname, sizeof fname, "F%d", i + 1);
        names[i] = strdup(name ? name : fname);
        types[i] = i < sp.ncols && sp.names[i] ? sp.types[i] : -1;
        int maxlen = 255, isint = 1, isdate = 1, any = 0;
        char buf[32];
        sqlite3_int64 v;
        for (j = first; j < nrows; j++) {
            const char *s = i < nf[j] ? rows[j][i] : NULL;
            if (!s) continue;
            any = 1;
            if ((int)strlen(s) > maxlen) maxlen = strlen(s);
            if (isint && !parse_int(s, &v)) isint = 0;
            if (isdate && !parse_date(s, buf)) isdate = 0;
        }
        if (types[i] < 0) types[i] = !any ? T_TEXT : isint ? T_INT : isdate ? T_DATE : T_TEXT;
        sqlite3_str_appendf(sql, "%s\"%w\" ", i ? ", " : "", names[i]);
        sqlite3_str_appendf(sql, decl[types[i]], maxlen);
    }
    sqlite3_str_appendall(sql, ")");
    char *create = sqlite3_str_finish(sql), *err = NULL;
    sqlite3_stmt *ins = NULL;
    if (sqlite3_exec(db, create, NULL, NULL, &err) != SQLITE_OK) {
        fprintf(stderr, "textdriver: %s: %s\n", file, err);
        sqlite3_free(err);
    } else {
        sql = sqlite3_str_new(db);
        sqlite3_str_appendf(sql, "INSERT INTO \"%w\" VALUES (", file);
        for (i = 0; i < ncols; i++) sqlite3_str_appendall(sql, i ? ", ?" : "?");
        sqlite3_str_appendall(sql, ")");
        char *insert = sqlite3_str_finish(sql);
        sqlite3_prepare_v2(db, insert, -1, &ins, NULL);
        sqlite3_free(insert);
        for (j = first; ins && j < nrows; j++) {
            for (i = 0; i < ncols; i++) bind_value(ins, i + 1, types[i], i < nf[j] ? rows[j][i] : NULL);
            if (sqlite3_step(ins) != SQLITE_DONE) fprintf(stderr, "textdriver: %s: %s\n", file, sqlite3_errmsg(db));
            sqlite3_reset(ins);
        }
        sqlite3_finalize(ins);
    }
    sqlite3_free(create);
    for (i = 0; i < ncols; i++) free(names[i]);
    for (i = 0; i < MAXCOLS; i++) free(sp.names[i]);
    for (j = 0; j < nrows; j++) free(rows[j]);
    free(names); free(types); free(rows); free(nf); free(f); free(text);
}

/* Loads every .txt and .csv file of dir into a new SQLite database file db_path. */
static int load_folder(const char *dir, const char *db_path)
{
    DIR *d = opendir(dir);
    sqlite3 *db = NULL;
    struct dirent *e;
    char *ini = NULL;
    size_t len;
    if (!d || sqlite3_open(db_path, &db) != SQLITE_OK) {
        if (d) closedir(d);
        sqlite3_close(db);
        return 0;
    }
    while ((e = readdir(d)))
        if (!strcasecmp(e->d_name, "schema.ini")) {
            char *path = sqlite3_mprintf("%s/%s", dir, e->d_name);
            ini = slurp(path, &len);
            sqlite3_free(path);
        }
    sqlite3_exec(db, "PRAGMA journal_mode=OFF; PRAGMA synchronous=OFF; BEGIN", NULL, NULL, NULL);
    rewinddir(d);
    while ((e = readdir(d))) {
        size_t n = strlen(e->d_name);
        struct stat st;
        char *path = sqlite3_mprintf("%s/%s", dir, e->d_name);
        if (n > 4 && (!strcasecmp(e->d_name + n - 4, ".txt") || !strcasecmp(e->d_name + n - 4, ".csv")) &&
            !stat(path, &st) && S_ISREG(st.st_mode))
            load_table(db, dir, e->d_name, ini);
        sqlite3_free(path);
    }
    sqlite3_exec(db, "COMMIT", NULL, NULL, NULL);
    closedir(d);
    free(ini);
    return sqlite3_close(db) == SQLITE_OK;
}

/* ---------------------------------------------------------------- connections */

/* The temporary database of each connection, removed on SQLDisconnect (or at exit). */
static struct conn { SQLHDBC dbc; char *path; struct conn *next; } *conns;
static pthread_mutex_t conns_lock = PTHREAD_MUTEX_INITIALIZER;

static void forget(SQLHDBC dbc)
{
    pthread_mutex_lock(&conns_lock);
    for (struct conn **c = &conns, *x; (x = *c); )
        if (x->dbc == dbc || !dbc) { unlink(x->path); free(x->path); *c = x->next; free(x); }
        else c = &x->next;
    pthread_mutex_unlock(&conns_lock);
}

__attribute__((destructor)) static void forget_all(void) { forget(NULL); }

/* The value of key in an ODBC connection string (key=value;... or key={value}), or NULL. */
static char *conn_value(const char *s, const char *key)
{
    while (*s) {
        s += strspn(s, " ;");
        size_t k = strcspn(s, "=;");
        const char *v = s + k, *end;
        if (*v != '=') { s = v; continue; }
        v++;
        end = *v == '{' && strchr(v, '}') ? strchr(v, '}') + 1 : v + strcspn(v, ";");
        while (k && s[k - 1] == ' ') k--;
        if (k == strlen(key) && !strncasecmp(s, key, k)) {
            if (*v == '{' && end[-1] == '}') return strndup(v + 1, end - v - 2);
            while (end > v && end[-1] == ' ') end--;
            return strndup(v, end - v);
        }
        s = end;
    }
    return NULL;
}

SQLRETURN SQL_API SQLDriverConnect(SQLHDBC dbc, SQLHWND hwnd, SQLCHAR *in, SQLSMALLINT inlen, SQLCHAR *out,
                                   SQLSMALLINT outmax, SQLSMALLINT *outlen, SQLUSMALLINT completion)
{
    REAL(SQLDriverConnect)
    char *cs = in ? strndup((char *)in, inlen == SQL_NTS ? strlen((char *)in) : (size_t)inlen) : strdup("");
    char *dir = conn_value(cs, "dbq"), *p;
    if (!dir) dir = conn_value(cs, "DefaultDir");
    for (p = dir; p && *p; p++) if (*p == '\\') *p = '/';
    const char *tmp = getenv("TMPDIR");
    char *path = sqlite3_mprintf("%s/textdriver-XXXXXX.db", tmp && *tmp ? tmp : "/tmp");
    int fd = mkstemps(path, 3);
    struct stat st;
    int ok = fd >= 0 && dir && !stat(dir, &st) && S_ISDIR(st.st_mode) && load_folder(dir, path);
    if (fd >= 0) close(fd);
    /* A folder that cannot be read: the SQLite driver then fails to open a database file that
     * does not exist (NoCreat), and reports that error itself. */
    char *mine = ok ? sqlite3_mprintf("Database=%s", path)
                    : sqlite3_mprintf("Database=%s/ (dbq is not a readable folder)", dir ? dir : "(none)");
    mine = sqlite3_mprintf("%z;NoCreat=1;NoTXN=1;StepAPI=0;ShortNames=0;LongNames=0;NoWCHAR=1;BigInt=0;"
                           "JDConv=0;OEMCP=0;SyncPragma=OFF;JournalMode=OFF", mine);
    SQLRETURN r = real_fn(dbc, hwnd, (SQLCHAR *)mine, SQL_NTS, out, outmax, outlen, SQL_DRIVER_NOPROMPT);
    if (ok && SQL_SUCCEEDED(r)) {
        struct conn *c = malloc(sizeof *c);
        c->dbc = dbc;
        c->path = strdup(path);
        pthread_mutex_lock(&conns_lock);
        c->next = conns;
        conns = c;
        pthread_mutex_unlock(&conns_lock);
    } else if (fd >= 0)
        unlink(path);
    (void)completion;
    sqlite3_free(mine);
    sqlite3_free(path);
    free(dir);
    free(cs);
    return r;
}

SQLRETURN SQL_API SQLDisconnect(SQLHDBC dbc)
{
    REAL(SQLDisconnect)
    SQLRETURN r = real_fn(dbc);
    if (SQL_SUCCEEDED(r)) forget(dbc);
    return r;
}

/* ---------------------------------------------------------------- SQL text */

#define IDENT(c) (isalnum((unsigned char)(c)) || (c) == '_' || (unsigned char)(c) >= 0x80)

/* The Microsoft driver's SQL in SQLite's words: an unbracketed table name with an extension after
 * FROM or JOIN (FROM BIRTH.txt) is bracketed, LEN( becomes LENGTH(. Quoted text is left alone. */
static char *rewrite(const char *sql, SQLINTEGER len)
{
    size_t n = len == SQL_NTS ? strlen(sql) : (size_t)len, i = 0, j, k;
    char *u = to_utf8((const unsigned char *)sql, n, &n);
    const char *s = u ? u : sql;
    sqlite3_str *o = sqlite3_str_new(NULL);
    while (i < n) {
        char c = s[i];
        if (c == '\'' || c == '"' || c == '[' || c == '`') {
            for (j = i + 1; j < n && s[j] != (c == '[' ? ']' : c); j++) ;
            j = j < n ? j + 1 : n;
        } else if (IDENT(c) && !isdigit((unsigned char)c) && (i == 0 || !IDENT(s[i - 1]))) {
            for (j = i; j < n && IDENT(s[j]); j++) ;
            for (k = j; k < n && isspace((unsigned char)s[k]); k++) ;
            if (j - i == 3 && !strncasecmp(s + i, "LEN", 3) && k < n && s[k] == '(') {
                sqlite3_str_appendall(o, "LENGTH");
                i = j;
                continue;
            }
            if (j - i == 4 && (!strncasecmp(s + i, "FROM", 4) || !strncasecmp(s + i, "JOIN", 4))) {
                size_t t = k;
                while (t < n && (IDENT(s[t]) || s[t] == '.')) t++;
                if (t > k && memchr(s + k, '.', t - k)) {
                    sqlite3_str_appendf(o, "%.*s[%.*s]", (int)(k - i), s + i, (int)(t - k), s + k);
                    i = t;
                    continue;
                }
            }
        } else
            j = i + 1;
        sqlite3_str_append(o, s + i, j - i);
        i = j;
    }
    free(u);
    return sqlite3_str_finish(o);
}

SQLRETURN SQL_API SQLExecDirect(SQLHSTMT st, SQLCHAR *sql, SQLINTEGER len)
{
    REAL(SQLExecDirect)
    if (!sql) return real_fn(st, sql, len);
    char *q = rewrite((char *)sql, len);
    SQLRETURN r = real_fn(st, (SQLCHAR *)q, SQL_NTS);
    sqlite3_free(q);
    return r;
}

SQLRETURN SQL_API SQLPrepare(SQLHSTMT st, SQLCHAR *sql, SQLINTEGER len)
{
    REAL(SQLPrepare)
    if (!sql) return real_fn(st, sql, len);
    char *q = rewrite((char *)sql, len);
    SQLRETURN r = real_fn(st, (SQLCHAR *)q, SQL_NTS);
    sqlite3_free(q);
    return r;
}
