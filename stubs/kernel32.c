/* Stand-in for Windows' kernel32.dll, which these machines lack: the two INI-file calls that
   power.vb and systemupdate.vb declare, GetPrivateProfileStringA and WritePrivateProfileStringA,
   working on the file as Windows does for those callers. Built into libkernel32.so by part.vbproj. */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

/* Reads the whole file, its Windows path taken with \ as /; NULL when it is missing. */
static char *load(const char *name, char *path, long *n)
{
    FILE *f;
    char *b, *p;
    snprintf(path, 4096, "%s", name);
    for (p = path; *p; p++)
        if (*p == '\\')
            *p = '/';
    *n = 0;
    if (!(f = fopen(path, "rb")))
        return NULL;
    fseek(f, 0, SEEK_END);
    *n = ftell(f);
    rewind(f);
    b = malloc(*n + 1);
    *n = fread(b, 1, *n, f);
    fclose(f);
    return b;
}

static void trim(const char **s, const char **e)
{
    while (*s < *e && isspace((unsigned char)**s))
        (*s)++;
    while (*e > *s && isspace((unsigned char)(*e)[-1]))
        (*e)--;
}

/* Equal to want, trimmed and case-insensitively. */
static int same(const char *s, const char *e, const char *want)
{
    trim(&s, &e);
    return (size_t)(e - s) == strlen(want) && strncasecmp(s, want, e - s) == 0;
}

/* Finds key in section: 1 with its line in [*ls, *le); else 0, with *ins where a new key
   of the section goes, or -1 when there is no such section. */
static int find(const char *b, long n, const char *sec, const char *key, long *ls, long *le, long *ins)
{
    long i = 0, s, e;
    int in = 0;
    const char *p, *q, *r;
    *ins = -1;
    while (i < n) {
        s = i;
        while (i < n && b[i] != '\n')
            i++;
        e = i > s && b[i - 1] == '\r' ? i - 1 : i;
        if (i < n)
            i++;
        p = b + s;
        q = b + e;
        trim(&p, &q);
        if (p < q && *p == '[') {
            if (in)
                break;
            r = memchr(p, ']', q - p);
            if ((in = r && same(p + 1, r, sec)))
                *ins = i;
        } else if (in && p < q) {
            *ins = i;
            r = memchr(p, '=', q - p);
            if (r && same(p, r, key)) {
                *ls = s;
                *le = e;
                return 1;
            }
        }
    }
    return 0;
}

int GetPrivateProfileStringA(const char *sec, const char *key, const char *def, char *ret, int size, const char *file)
{
    char path[4096];
    long n, ls, le, ins, c = 0;
    char *b = load(file, path, &n);
    const char *v = def ? def : "", *ve = v + strlen(v);
    if (b && find(b, n, sec, key, &ls, &le, &ins)) {
        v = (char *)memchr(b + ls, '=', le - ls) + 1;
        ve = b + le;
    }
    trim(&v, &ve);
    if (size > 0) {
        c = ve - v < size - 1 ? ve - v : size - 1;
        memcpy(ret, v, c);
        ret[c] = 0;
    }
    free(b);
    return c;
}

int WritePrivateProfileStringA(const char *sec, const char *key, const char *val, const char *file)
{
    char path[4096];
    long n, ls, le, ins;
    char *b = load(file, path, &n);
    int found = find(b, n, sec, key, &ls, &le, &ins);
    FILE *f;
    if (!found)
        ls = le = ins < 0 ? n : ins;
    if (!(f = fopen(path, "wb"))) {
        free(b);
        return 0;
    }
    fwrite(b, 1, ls, f);
    if (!found && ls > 0 && b[ls - 1] != '\n')
        fputs("\r\n", f);
    if (ins < 0)
        fprintf(f, "[%s]\r\n", sec);
    fprintf(f, found ? "%s=%s" : "%s=%s\r\n", key, val);
    fwrite(b + le, 1, n - le, f);
    found = fclose(f) == 0;
    free(b);
    return found;
}
