/* Stand-in for the Windows DLL kernel32: the INI read GetPrivateProfileStringA, as Windows does it,
   for Mono, which looks for libkernel32.so beside the program. Build: gcc -shared -fPIC -o libkernel32.so kernel32.c */
#include <ctype.h>
#include <stdio.h>
#include <string.h>
#include <strings.h>

static char *trim(char *s)
{
    char *end = s + strlen(s);
    while (isspace((unsigned char)*s)) s++;
    while (end > s && isspace((unsigned char)end[-1])) *--end = 0;
    return s;
}

int GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                             char *buffer, int size, const char *file)
{
    char path[4096], line[4096], *value = NULL, *name, *eq;
    int in_section = 0, n;
    FILE *f;

    if (size <= 0) return 0;
    snprintf(path, sizeof path, "%s", file);
    for (name = path; *name; name++) if (*name == '\\') *name = '/';
    f = fopen(path, "r");
    while (f && !value && fgets(line, sizeof line, f)) {
        name = trim(line);
        if (*name == '[' && (eq = strchr(name, ']'))) {
            *eq = 0;
            in_section = strcasecmp(trim(name + 1), section) == 0;
        } else if (in_section && (eq = strchr(name, '='))) {
            *eq = 0;
            if (strcasecmp(trim(name), key) == 0) value = trim(eq + 1);
        }
    }
    if (f) fclose(f);
    if (!value) value = def ? (char *)def : "";
    n = strlen(value) < (size_t)size ? (int)strlen(value) : size - 1;
    memcpy(buffer, value, n);
    buffer[n] = 0;
    return n;
}
