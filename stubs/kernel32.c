/* Stand-in for Windows, not Windows: libKernel32.so gives Mono's P/Invoke Kernel32's INI
   functions, and, preloaded (LD_PRELOAD) into Mono, stands for the C: drive: a path with
   "<letter>:\" or "<letter>:/" at its start or after a '/' (Mono puts the working folder before
   it) is used from the drive on, without the letter and colon, '\' turned to '/':
   C:\SPW\SPW.INI is /SPW/SPW.INI, as Mono itself maps a program that it starts. */
#define _GNU_SOURCE
#include <ctype.h>
#include <dirent.h>
#include <dlfcn.h>
#include <stdarg.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/stat.h>
#include <sys/time.h>
#include <unistd.h>

static const char *drive(const char *p, char *buf)
{
    const char *s;
    char *d = buf;
    for (s = p; s && *s; s++)
        if ((s == p || s[-1] == '/') && isalpha((unsigned char)s[0]) && s[1] == ':' &&
            (s[2] == '\\' || s[2] == '/')) {
            for (s += 2; *s && d < buf + 4095; s++)
                *d++ = *s == '\\' ? '/' : *s;
            *d = 0;
            return buf;
        }
    return p;
}

/* The libc calls that Mono makes with a path, each passing the mapped path on. */
#define REAL(name) static __typeof__(name) *real; char b[4096]; \
    if (!real) real = (__typeof__(name) *)dlsym(RTLD_NEXT, #name)
#define ZERO(ret, name) ret name(const char *p) { REAL(name); return real(drive(p, b)); }
#define ONE(ret, name, T) ret name(const char *p, T a) { REAL(name); return real(drive(p, b), a); }
#define TWO(name) int name(const char *p, const char *q) \
    { char c[4096]; REAL(name); return real(drive(p, b), drive(q, c)); }

ZERO(int, rmdir)
ZERO(int, unlink)
ZERO(DIR *, opendir)
ONE(int, stat, struct stat *)
ONE(int, lstat, struct stat *)
ONE(int, access, int)
ONE(int, mkdir, mode_t)
ONE(int, utimes, const struct timeval *)
ONE(char *, realpath, char *)
ONE(FILE *, fopen, const char *)
TWO(rename)
TWO(link)

int open(const char *p, int f, ...)
{
    va_list v;
    mode_t m;
    REAL(open);
    va_start(v, f);
    m = va_arg(v, mode_t);
    va_end(v);
    return real(drive(p, b), f, m);
}

int execve(const char *p, char *const a[], char *const e[])
{
    REAL(execve);
    return real(drive(p, b), a, e);
}

/* Reads the file whole: a missing file reads as empty. */
static char *slurp(const char *file, long *n)
{
    char b[4096];
    FILE *f = fopen(drive(file, b), "rb");
    char *t;
    *n = 0;
    if (f && fseek(f, 0, SEEK_END) == 0 && (*n = ftell(f)) < 0)
        *n = 0;
    t = calloc(*n + 1, 1);
    if (f) {
        rewind(f);
        *n = fread(t, 1, *n, f);
        fclose(f);
    }
    return t;
}

/* Finds the section sec in t and, in it, the line of key (*ls to *le). *end is where a new key
   goes: after the section's last line. Returns whether the section is there. */
static int find(const char *t, const char *sec, const char *key, const char **ls,
                const char **le, const char **end)
{
    const char *l, *e, *a, *z;
    int in = 0, found = 0;
    *ls = NULL;
    for (l = t; *l; l = e + (*e != 0)) {
        e = strchrnul(l, '\n');
        for (a = l; a < e && isspace((unsigned char)*a); a++)
            ;
        if (*a == '[') {
            if (in)
                break;
            z = memchr(a, ']', e - a);
            in = z && z - a - 1 == (long)strlen(sec) && !strncasecmp(a + 1, sec, z - a - 1);
            found |= in;
        } else if (!in || a == e)
            continue;
        else if ((z = memchr(a, '=', e - a))) {
            while (z > a && isspace((unsigned char)z[-1]))
                z--;
            if (z - a == (long)strlen(key) && !strncasecmp(a, key, z - a)) {
                *ls = l;
                *le = e;
                return 1;
            }
        }
        if (in)
            *end = e + (*e != 0);
    }
    return found;
}

int GetPrivateProfileString(const char *sec, const char *key, const char *def, char *out,
                            int size, const char *file)
{
    long n;
    char *t = slurp(file, &n);
    const char *ls, *le, *end, *v = def ? def : "";
    int len;
    if (find(t, sec, key, &ls, &le, &end) && ls) {
        for (v = strchr(ls, '=') + 1; v < le && isspace((unsigned char)*v); v++)
            ;
        while (le > v && isspace((unsigned char)le[-1]))
            le--;
    } else
        le = v + strlen(v);
    len = le - v < size ? le - v : size - 1;
    memcpy(out, v, len);
    out[len] = 0;
    free(t);
    return len;
}

int WritePrivateProfileString(const char *sec, const char *key, const char *val, const char *file)
{
    long n;
    char b[4096], *t = slurp(file, &n);
    const char *ls, *le, *end = t + n;
    int has = find(t, sec, key, &ls, &le, &end);
    FILE *f = fopen(drive(file, b), "wb");
    if (!f)
        return free(t), 0;
    if (ls) {
        fwrite(t, 1, ls - t, f);
        fprintf(f, "%s=%s%s", key, val, le);
    } else {
        fwrite(t, 1, end - t, f);
        if (end > t && end[-1] != '\n')
            fputc('\n', f);
        if (!has)
            fprintf(f, "[%s]\n", sec);
        fprintf(f, "%s=%s\n%s", key, val, end);
    }
    fclose(f);
    free(t);
    return 1;
}
