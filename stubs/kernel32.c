/* Stand-in for KERNEL32.DLL under Mono: only GetPrivateProfileStringA, the one function PingTray
   calls. Built as a shared library and loaded with LD_PRELOAD (see stubs/run); Mono's dllmap
   sends kernel32.dll to __Internal, where this symbol is found.
   Reads the INI file at lpFileName ('\' read as '/'), matches section and key without regard to
   case, trims the value, falls back to lpDefault when the file, section or key is missing, cuts
   the result to nSize-1 characters and returns its length. */
#include <ctype.h>
#include <stdio.h>
#include <string.h>
#include <strings.h>

static char *trim(char *s)
{
    char *end;
    while (isspace((unsigned char)*s)) s++;
    end = s + strlen(s);
    while (end > s && isspace((unsigned char)end[-1])) *--end = '\0';
    return s;
}

unsigned GetPrivateProfileStringA(const char *app, const char *key, const char *def,
                                  char *out, unsigned size, const char *file)
{
    char path[4096], line[4096], fallback[4096], *p, *eq, *value = NULL;
    int in_section = 0;
    size_t n;
    FILE *f;

    snprintf(path, sizeof path, "%s", file);
    for (p = path; *p; p++) if (*p == '\\') *p = '/';
    f = fopen(path, "r");
    if (f) {
        while (!value && fgets(line, sizeof line, f)) {
            p = trim(line);
            if (*p == '[') {
                eq = strchr(p, ']');
                if (eq) *eq = '\0';
                in_section = strcasecmp(trim(p + 1), app) == 0;
            } else if (in_section && (eq = strchr(p, '=')) != NULL) {
                *eq = '\0';
                if (strcasecmp(trim(p), key) == 0) value = trim(eq + 1);
            }
        }
        fclose(f);
    }
    if (!value) {
        snprintf(fallback, sizeof fallback, "%s", def ? def : "");
        value = trim(fallback);
    }
    if (size == 0) return 0;
    n = strlen(value);
    if (n > size - 1) n = size - 1;
    memcpy(out, value, n);
    out[n] = '\0';
    return (unsigned)n;
}
