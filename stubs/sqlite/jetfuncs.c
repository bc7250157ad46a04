/*
 * jetfuncs.c: stand-in for the Access functions of the Jet engine.
 *
 * The program's SQL is written for Access databases (Jet). Here the databases are SQLite
 * files opened through unixODBC and the SQLite3 ODBC driver, which loads this extension
 * (LoadExt= in the data source entry written by scripts/odbc-host.sh). It gives SQLite the
 * Access functions that the program's SQL calls:
 *   CInt(x), CLng(x)  round half to even (banker's rounding), range-checked as in Access
 *   Val(s)            the number at the start of s (blanks skipped, &H/&O prefixes), else 0
 *   Format(x, f)      '@' character patterns such as '@@/@@/@@ @@:@@:@@' and number patterns
 *                     such as '#,##0' (grouping, '0' / '#' digits, decimals after '.')
 * IIf is built into SQLite (3.32 and later).
 */
#include <sqlite3ext.h>
SQLITE_EXTENSION_INIT1

#include <ctype.h>
#include <math.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

/* Reads the value as a double the way an Access conversion does. Returns 0 when it is not a
 * number (text that does not parse completely). */
static int jet_number(sqlite3_value *v, double *out)
{
    const char *s;
    char *end;

    switch (sqlite3_value_type(v)) {
    case SQLITE_INTEGER:
        *out = (double)sqlite3_value_int64(v);
        return 1;
    case SQLITE_FLOAT:
        *out = sqlite3_value_double(v);
        return 1;
    case SQLITE_TEXT:
        s = (const char *)sqlite3_value_text(v);
        while (*s && isspace((unsigned char)*s)) s++;
        if (*s == '\0') return 0;
        *out = strtod(s, &end);
        if (end == s) return 0;
        while (*end && isspace((unsigned char)*end)) end++;
        return *end == '\0';
    default:
        return 0;
    }
}

static void jet_round_int(sqlite3_context *ctx, int argc, sqlite3_value **argv, double lo, double hi)
{
    double d;
    (void)argc;
    if (sqlite3_value_type(argv[0]) == SQLITE_NULL) {
        sqlite3_result_null(ctx);
        return;
    }
    if (!jet_number(argv[0], &d)) {
        sqlite3_result_error(ctx, "Type mismatch", -1);
        return;
    }
    d = nearbyint(d);   /* default rounding mode: half to even */
    if (d < lo || d > hi) {
        sqlite3_result_error(ctx, "Overflow", -1);
        return;
    }
    sqlite3_result_int64(ctx, (sqlite3_int64)d);
}

static void jet_cint(sqlite3_context *ctx, int argc, sqlite3_value **argv)
{
    jet_round_int(ctx, argc, argv, -32768.0, 32767.0);
}

static void jet_clng(sqlite3_context *ctx, int argc, sqlite3_value **argv)
{
    jet_round_int(ctx, argc, argv, -2147483648.0, 2147483647.0);
}

static void jet_val(sqlite3_context *ctx, int argc, sqlite3_value **argv)
{
    const char *s;
    char buf[128];
    size_t n = 0;
    int digits = 0, dot = 0, exp = 0;
    (void)argc;

    switch (sqlite3_value_type(argv[0])) {
    case SQLITE_NULL:
        sqlite3_result_null(ctx);
        return;
    case SQLITE_INTEGER:
    case SQLITE_FLOAT:
        sqlite3_result_double(ctx, sqlite3_value_double(argv[0]));
        return;
    }
    s = (const char *)sqlite3_value_text(argv[0]);
    while (*s == ' ' || *s == '\t' || *s == '\n' || *s == '\r') s++;
    if (s[0] == '&' && (s[1] == 'H' || s[1] == 'h' || s[1] == 'O' || s[1] == 'o')) {
        int base = (s[1] == 'H' || s[1] == 'h') ? 16 : 8;
        long long r = 0;
        for (s += 2; *s; s++) {
            int c = tolower((unsigned char)*s), k;
            if (c == ' ' || c == '\t') continue;
            if (c >= '0' && c <= '9') k = c - '0';
            else if (c >= 'a' && c <= 'f') k = c - 'a' + 10;
            else break;
            if (k >= base) break;
            r = r * base + k;
        }
        sqlite3_result_double(ctx, (double)r);
        return;
    }
    /* Blanks inside the number are skipped; the first other character ends it. */
    for (; *s && n < sizeof(buf) - 1; s++) {
        char c = *s;
        if (c == ' ' || c == '\t' || c == '\n' || c == '\r') continue;
        if ((c == '+' || c == '-') && (n == 0 || buf[n - 1] == 'e')) {
            buf[n++] = c;
        } else if (c >= '0' && c <= '9') {
            buf[n++] = c;
            digits++;
        } else if (c == '.' && !dot && !exp) {
            buf[n++] = c;
            dot = 1;
        } else if ((c == 'e' || c == 'E' || c == 'd' || c == 'D') && digits && !exp) {
            buf[n++] = 'e';
            exp = 1;
        } else {
            break;
        }
    }
    buf[n] = '\0';
    sqlite3_result_double(ctx, digits ? strtod(buf, NULL) : 0.0);
}

/* '@' takes a character or a blank, '&' a character or nothing; filled from the right unless
 * the pattern holds '!'. Characters left over stay in front (or behind, with '!'). */
static void jet_format_chars(sqlite3_context *ctx, const char *s, const char *f)
{
    size_t sl = strlen(s), fl = strlen(f), i, out = 0;
    int left = strchr(f, '!') != NULL;
    char *r = sqlite3_malloc((int)(sl + fl + 1));
    if (!r) {
        sqlite3_result_error_nomem(ctx);
        return;
    }
    if (left) {
        size_t k = 0;
        for (i = 0; i < fl; i++) {
            if (f[i] == '!') continue;
            if (f[i] == '@') r[out++] = k < sl ? s[k++] : ' ';
            else if (f[i] == '&') { if (k < sl) r[out++] = s[k++]; }
            else r[out++] = f[i];
        }
        while (k < sl) r[out++] = s[k++];
        r[out] = '\0';
    } else {
        /* Built backwards into the end of a buffer, then moved to the front. */
        size_t cap = sl + fl, p = cap, k = sl;
        char *t = sqlite3_malloc((int)(cap + 1));
        if (!t) {
            sqlite3_free(r);
            sqlite3_result_error_nomem(ctx);
            return;
        }
        for (i = fl; i-- > 0;) {
            if (f[i] == '@') t[--p] = k > 0 ? s[--k] : ' ';
            else if (f[i] == '&') { if (k > 0) t[--p] = s[--k]; }
            else t[--p] = f[i];
        }
        while (k > 0) t[--p] = s[--k];
        out = cap - p;
        memcpy(r, t + p, out);
        r[out] = '\0';
        sqlite3_free(t);
    }
    sqlite3_result_text(ctx, r, (int)out, sqlite3_free);
}

/* Number patterns: '0' a digit always shown, '#' a digit shown when needed, ',' in the
 * integer part groups thousands, '.' starts the decimals. Rounds half away from zero. */
static void jet_format_number(sqlite3_context *ctx, double d, const char *f)
{
    const char *dp = strchr(f, '.');
    const char *p;
    int minint = 0, mindec = 0, decs = 0, group = 0;
    char digits[400], r[600];
    size_t n, pad, total, k, out = 0;

    for (p = f; *p && p != dp; p++) {
        if (*p == '0') minint++;
        else if (*p == ',') group = 1;
    }
    if (dp) {
        for (p = dp + 1; *p; p++) {
            if (*p == '0') mindec = ++decs;
            else if (*p == '#') decs++;
        }
    }
    if (decs > 15) decs = mindec = 15;

    d = round(d * pow(10.0, decs)) / pow(10.0, decs);
    snprintf(digits, sizeof(digits), "%.*f", decs, fabs(d));
    if (strspn(digits, "0.") != strlen(digits) && d < 0) r[out++] = '-';
    n = strcspn(digits, ".");
    if (n == 1 && digits[0] == '0' && minint == 0) n = 0;   /* '#' shows no leading zero */
    pad = n < (size_t)minint ? (size_t)minint - n : 0;
    total = pad + n;
    for (k = 0; k < total; k++) {
        r[out++] = k < pad ? '0' : digits[k - pad];
        if (group && k + 1 < total && (total - 1 - k) % 3 == 0) r[out++] = ',';
    }
    if (decs > 0) {
        const char *frac = digits + strcspn(digits, ".") + 1;
        int keep = decs;
        while (keep > mindec && frac[keep - 1] == '0') keep--;
        if (keep > 0) {
            r[out++] = '.';
            memcpy(r + out, frac, (size_t)keep);
            out += (size_t)keep;
        }
    }
    r[out] = '\0';
    sqlite3_result_text(ctx, r, (int)out, SQLITE_TRANSIENT);
}

static void jet_format(sqlite3_context *ctx, int argc, sqlite3_value **argv)
{
    const char *f;
    const char *s;
    double d;
    char num[64];

    if (sqlite3_value_type(argv[0]) == SQLITE_NULL) {
        sqlite3_result_null(ctx);
        return;
    }
    f = argc > 1 ? (const char *)sqlite3_value_text(argv[1]) : NULL;
    if (f == NULL) f = "";

    if (strpbrk(f, "@&") != NULL) {
        if (sqlite3_value_type(argv[0]) == SQLITE_FLOAT) {
            snprintf(num, sizeof(num), "%.15g", sqlite3_value_double(argv[0]));
            s = num;
        } else {
            s = (const char *)sqlite3_value_text(argv[0]);
        }
        jet_format_chars(ctx, s, f);
        return;
    }
    if (*f != '\0' && strspn(f, "#0,.") == strlen(f) && jet_number(argv[0], &d)) {
        jet_format_number(ctx, d, f);
        return;
    }
    /* Any other pattern or value: the value as text. */
    if (sqlite3_value_type(argv[0]) == SQLITE_FLOAT) {
        snprintf(num, sizeof(num), "%.15g", sqlite3_value_double(argv[0]));
        sqlite3_result_text(ctx, num, -1, SQLITE_TRANSIENT);
    } else {
        sqlite3_result_text(ctx, (const char *)sqlite3_value_text(argv[0]), -1, SQLITE_TRANSIENT);
    }
}

#ifdef _WIN32
__declspec(dllexport)
#endif
int sqlite3_extension_init(sqlite3 *db, char **pzErrMsg, const sqlite3_api_routines *pApi)
{
    int rc;
    (void)pzErrMsg;
    SQLITE_EXTENSION_INIT2(pApi);
    rc = sqlite3_create_function(db, "cint", 1, SQLITE_UTF8 | SQLITE_DETERMINISTIC, 0, jet_cint, 0, 0);
    if (rc == SQLITE_OK) rc = sqlite3_create_function(db, "clng", 1, SQLITE_UTF8 | SQLITE_DETERMINISTIC, 0, jet_clng, 0, 0);
    if (rc == SQLITE_OK) rc = sqlite3_create_function(db, "val", 1, SQLITE_UTF8 | SQLITE_DETERMINISTIC, 0, jet_val, 0, 0);
    if (rc == SQLITE_OK) rc = sqlite3_create_function(db, "format", 2, SQLITE_UTF8 | SQLITE_DETERMINISTIC, 0, jet_format, 0, 0);
    return rc;
}
