/* Stand-in for the Windows DLL kernel32.dll (built as libkernel32.so for Mono on Linux); not the Windows DLL.
   Only the INI profile calls and the locale calls the library makes. */
#define _GNU_SOURCE
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>
#include <locale.h>
#include <langinfo.h>

/* Opens a Windows file name: a backslash is a folder separator there, as MONO_IOMAP makes it for .NET. */
static FILE *wopen(const char *file, const char *mode)
{
    char *s = strdup(file), *p;
    FILE *f;
    for (p = s; *p; p++) if (*p == '\\') *p = '/';
    f = fopen(s, mode);
    free(s);
    return f;
}

static char *load(const char *file, long *n)
{
    FILE *f = file ? wopen(file, "rb") : NULL;
    char *t;
    *n = 0;
    if (!f) return NULL;
    fseek(f, 0, SEEK_END);
    *n = ftell(f);
    rewind(f);
    t = malloc(*n + 1);
    *n = fread(t, 1, *n, f);
    t[*n] = 0;
    fclose(f);
    return t;
}

static void trim(char **s, char **e)
{
    while (*s < *e && isspace((unsigned char)**s)) (*s)++;
    while (*e > *s && isspace((unsigned char)(*e)[-1])) (*e)--;
}

static int eq(char *s, char *e, const char *name)
{
    char *n = (char *)name, *ne = n + strlen(n);
    trim(&n, &ne);
    return e - s == ne - n && !strncasecmp(s, n, e - s);
}

/* Reads the line at p: kind 0 blank or ';' comment, 1 [section], 2 key; name [*ns,*ne) and
   value [*vs,*ve) (NULL without '=') trimmed. Returns the start of the next line. */
static char *line(char *p, int *kind, char **ns, char **ne, char **vs, char **ve)
{
    char *end = p + strcspn(p, "\r\n"), *next = end, *q;
    if (*next == '\r') next++;
    if (*next == '\n') next++;
    *ns = p; *ne = end; *vs = *ve = NULL;
    trim(ns, ne);
    if (*ns == *ne || **ns == ';') *kind = 0;
    else if (**ns == '[') {
        *kind = 1;
        (*ns)++;
        if ((q = memchr(*ns, ']', *ne - *ns))) *ne = q;
        trim(ns, ne);
    } else {
        *kind = 2;
        if ((q = memchr(*ns, '=', *ne - *ns))) { *vs = q + 1; *ve = *ne; *ne = q; trim(ns, ne); trim(vs, ve); }
    }
    return next;
}

static long put(char *d, char *s, char *e)
{
    memcpy(d, s, e - s);
    d[e - s] = 0;
    return e - s + 1;
}

/* Into *out: section names (sec NULL), the section's key names (key NULL, all 0) or key=value
   lines (all 1), each NUL-ended, returning the total; or the first value of key, returning its
   length, -1 when missing. */
static long walk(const char *file, const char *sec, const char *key, int all, char **out)
{
    long n, L = sec && key ? -1 : 0;
    char *t = load(file, &n), *p = t, *o = *out = malloc(n + 2), *ns, *ne, *vs, *ve;
    int k, in = 0;
    while (p && *p) {
        p = line(p, &k, &ns, &ne, &vs, &ve);
        if (k == 1) {
            in = sec && eq(ns, ne, sec);
            if (!sec) L += put(o + L, ns, ne);
        } else if (k == 2 && in) {
            if (key) {
                if (!eq(ns, ne, key)) continue;
                if (!vs) vs = ve = ne;
                if (ve - vs > 1 && (*vs == '"' || *vs == '\'') && ve[-1] == *vs) vs++, ve--;
                L = put(o, vs, ve) - 1;
                break;
            }
            if (all || vs) L += put(o + L, ns, ne);
            if (all && vs) o[L - 1] = '=', L += put(o + L, vs, ve);
        }
    }
    free(t);
    return L;
}

/* Copies a NUL-separated list, double NUL at the end; too small: truncated, returns size-2. */
static int list(char *buf, int size, char *o, long L)
{
    if (size < 2) { if (size > 0) *buf = 0; return 0; }
    if (L + 1 > size) L = size - 2;
    memcpy(buf, o, L);
    buf[L] = 0;
    if (L + 1 < size) buf[L + 1] = 0;
    return L;
}

int GetPrivateProfileStringA(const char *sec, const char *key, const char *def, char *buf, int size, const char *file)
{
    char *o, *s;
    long L = walk(file, sec, key, 0, &o);
    if (sec && key) {
        s = o;
        if (L < 0) {
            s = (char *)(def ? def : "");
            for (L = strlen(s); L && isspace((unsigned char)s[L - 1]); L--) ;
        }
        if (size < 1) L = 0;
        else {
            if (L >= size) L = size - 1;
            memcpy(buf, s, L);
            buf[L] = 0;
        }
    } else L = list(buf, size, o, L);
    free(o);
    return L;
}

int GetPrivateProfileSectionA(const char *sec, char *buf, int size, const char *file)
{
    char *o;
    long L = walk(file, sec ? sec : "", NULL, 1, &o);
    L = list(buf, size, o, L);
    free(o);
    return L;
}

/* key NULL deletes the section, value NULL the key; else sets key=value, adding what is missing. */
int WritePrivateProfileStringA(const char *sec, const char *key, const char *val, const char *file)
{
    long n;
    char *t = load(file, &n), *p, *l, *ns, *ne, *vs, *ve, *sa = NULL, *se, *ka = NULL, *kb, *ins = NULL, *a, *b;
    char *kn = (char *)key, *ke = kn ? kn + strlen(kn) : NULL;
    const char *eol = n && !memchr(t, '\r', n) ? "\n" : "\r\n";
    int k, nl = 0, r;
    FILE *f;
    if (!sec || !file) { free(t); return !sec && !key && !val; }
    if (!t) t = calloc(1, 1);
    if (kn) trim(&kn, &ke);
    se = t + n;
    for (p = t; *p; ) {
        l = p;
        p = line(p, &k, &ns, &ne, &vs, &ve);
        if (k == 1) {
            if (sa) { se = l; break; }
            if (eq(ns, ne, sec)) sa = ins = p;
        } else if (sa) {
            if (k == 2 && key && !ka && eq(ns, ne, key)) ka = l, kb = p, kn = ns, ke = ne;
            if (ns != ne) ins = p;
        }
    }
    if (!key ? !sa : !ka && !val) { free(t); return 1; }
    if (!key) a = sa, b = se;
    else if (ka) a = ka, b = kb;
    else a = b = sa ? ins : t + n, nl = a > t && a[-1] != '\n';
    if (!(f = wopen(file, "wb"))) { free(t); return 0; }
    fwrite(t, 1, a - t, f);
    if (nl) fputs(eol, f);
    if (key && !sa) fprintf(f, "[%s]%s", sec, eol);
    if (key && val) fprintf(f, "%.*s=%s%s", (int)(ke - kn), kn, val, eol);
    fwrite(b, 1, t + n - b, f);
    r = !ferror(f);
    r = !fclose(f) && r;
    free(t);
    return r;
}

int GetUserDefaultLCID(void)
{
    return 0x0400;
}

static int order(char c)
{
    return strchr("de", c) ? '1' : strchr("mbBhD", c) ? '0' : strchr("yYCGF", c) ? '2' : 0;
}

/* LOCALE_ITIME, LOCALE_IDATE and LOCALE_SDAYNAME1..7 from the POSIX locale (LC_ALL, LC_TIME, LANG);
   day names of an English LCID come from the C locale. Returns the chars written including NUL. */
int GetLocaleInfoA(int lcid, int type, char *buf, int size)
{
    locale_t loc = newlocale(LC_TIME_MASK, type >= 0x2A && (lcid & 0x3FF) == 9 ? "C" : "", 0);
    char v[2] = "0";
    const char *s = v, *f;
    int need;
    if (!loc) loc = newlocale(LC_TIME_MASK, "C", 0);
    if (type == 0x23) {
        v[0] = '1';
        for (f = nl_langinfo_l(T_FMT, loc); *f; f++)
            if (*f == '%' && f[1] && strchr("Ilr", f[1])) v[0] = '0';
    } else if (type == 0x21) {
        for (f = nl_langinfo_l(D_FMT, loc); *f; f++)
            if (*f == '%' && f[1] && order(f[1])) { v[0] = order(f[1]); break; }
    } else if (type >= 0x2A && type <= 0x30) s = nl_langinfo_l(DAY_1 + (type - 0x2A + 1) % 7, loc);
    else s = NULL;
    need = s ? strlen(s) + 1 : 0;
    if (size && need > size) need = 0;
    if (size && need) memcpy(buf, s, need);
    freelocale(loc);
    return need;
}
