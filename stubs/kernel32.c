/* Stand-in for the Windows DLL kernel32, built as libkernel32.so: only GetPrivateProfileStringA,
   the one member that delfile's Declare statements call. It reads the INI file for real. */
#include <ctype.h>
#include <stdint.h>
#include <stdio.h>
#include <string.h>
#include <strings.h>

static char *trim(char *s)
{
    char *end;

    while (isspace((unsigned char)*s))
        s++;
    end = s + strlen(s);
    while (end > s && isspace((unsigned char)end[-1]))
        *--end = '\0';
    return s;
}

/* Copies the value of key in section, or def where the file, section or key is missing, into
   buf: at most size - 1 characters and a NUL. Returns the count copied. */
intptr_t GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                                  char *buf, intptr_t size, const char *file)
{
    char name[4096], line[4096], *p, *end;
    const char *value = def ? def : "";
    int in_section = 0;
    size_t n;
    FILE *f;

    snprintf(name, sizeof name, "%s", file);
    for (p = name; *p; p++)
        if (*p == '\\')
            *p = '/';
    f = fopen(name, "r");
    while (f && fgets(line, sizeof line, f)) {
        p = trim(line);
        if (*p == '[') {
            if ((end = strchr(p, ']')) != NULL)
                *end = '\0';
            in_section = strcasecmp(trim(p + 1), section) == 0;
        } else if (in_section && (end = strchr(p, '=')) != NULL) {
            *end = '\0';
            if (strcasecmp(trim(p), key) == 0) {
                value = trim(end + 1);
                break;
            }
        }
    }
    if (size <= 0)
        n = 0;
    else {
        n = strlen(value);
        if (n > (size_t)size - 1)
            n = (size_t)size - 1;
        memcpy(buf, value, n);
        buf[n] = '\0';
    }
    if (f)
        fclose(f);
    return (intptr_t)n;
}
