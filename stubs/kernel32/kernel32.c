/* Stand-in for Windows' kernel32.dll: the one function EcUtlHasp declares from it,
   GetPrivateProfileStringA, reading an INI file as Windows does for its callers.
   Built as libkernel32.so beside EcUtlHasp.exe, where Mono's P/Invoke finds it. */
#include <ctype.h>
#include <dirent.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

static char *trim(char *s)
{
    char *e;
    while (isspace((unsigned char)*s)) s++;
    e = s + strlen(s);
    while (e > s && isspace((unsigned char)e[-1])) *--e = 0;
    return s;
}

/* Opens the file, its name matched without regard to case in its folder. */
static FILE *open_ini(const char *name)
{
    char path[4096], dir[4096], *slash, *p;
    const char *base;
    struct dirent *d;
    DIR *dp;
    FILE *f = NULL;

    if (!strpbrk(name, "\\/")) {
        const char *win = getenv("WINDIR");
        snprintf(path, sizeof path, "%s/%s", win && *win ? win : ".", name);
    } else {
        snprintf(path, sizeof path, "%s", name);
    }
    for (p = path; *p; p++)
        if (*p == '\\') *p = '/';
    slash = strrchr(path, '/');
    *slash = 0;
    base = slash + 1;
    dp = opendir(*path ? path : "/");
    if (!dp) return NULL;
    while (!f && (d = readdir(dp)))
        if (!strcasecmp(d->d_name, base)) {
            snprintf(dir, sizeof dir, "%s/%s", path, d->d_name);
            f = fopen(dir, "r");
        }
    closedir(dp);
    return f;
}

static int copy_out(const char *s, char *buf, int size)
{
    int n = (int)strlen(s);
    if (size <= 0) return 0;
    if (n > size - 1) n = size - 1;
    memcpy(buf, s, n);
    buf[n] = 0;
    return n;
}

int GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                             char *buf, int size, const char *file)
{
    char line[4096], *s, *eq;
    int in_section = 0, n = -1;
    FILE *f = open_ini(file);

    while (f && n < 0 && fgets(line, sizeof line, f)) {
        s = trim(line);
        if (*s == '[') {
            eq = strchr(s, ']');
            if (eq) *eq = 0;
            in_section = !strcasecmp(trim(s + 1), section);
        } else if (in_section && (eq = strchr(s, '='))) {
            *eq = 0;
            if (!strcasecmp(trim(s), key))
                n = copy_out(trim(eq + 1), buf, size);
        }
    }
    if (f) fclose(f);
    return n < 0 ? copy_out(def ? def : "", buf, size) : n;
}
