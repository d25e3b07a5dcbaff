/* A stand-in for the one call of Windows' kernel32 that AppUd makes, GetPrivateProfileStringA; not
 * Windows. It reads the value of a key in a section of an INI file, or gives the default. The build
 * puts it beside AppUd.exe as libkernel32.so, where Mono finds it for Lib "kernel32". */
#include <ctype.h>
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

unsigned int GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                                      char *out, unsigned int size, const char *file)
{
    char line[4096], *p, *mark;
    const char *value = def ? def : "";
    int in_section = 0;
    FILE *f = fopen(file, "r");

    while (f && fgets(line, sizeof line, f)) {
        p = trim(line);
        if (*p == '[' && (mark = strchr(p, ']')) != NULL) {
            *mark = '\0';
            in_section = strcasecmp(trim(p + 1), section) == 0;
        } else if (in_section && (mark = strchr(p, '=')) != NULL) {
            *mark = '\0';
            if (strcasecmp(trim(p), key) == 0) {
                value = trim(mark + 1);
                break;
            }
        }
    }
    if (size > 0) {
        strncpy(out, value, size - 1);
        out[size - 1] = '\0';
    }
    if (f)
        fclose(f);
    return size > 0 ? (unsigned int)strlen(out) : 0;
}
