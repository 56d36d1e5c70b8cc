/* Stand-in for the Windows kernel32 library: only GetPrivateProfileStringA, which reads a key of an
   INI file for real. A path may use backslashes, as on Windows. */
#include <ctype.h>
#include <stdio.h>
#include <string.h>
#include <strings.h>

static char *trim(char *s)
{
    char *end;
    while (isspace((unsigned char)*s)) s++;
    end = s + strlen(s);
    while (end > s && isspace((unsigned char)end[-1])) *--end = 0;
    return s;
}

int GetPrivateProfileStringA(const char *section, const char *key, const char *deflt,
                             char *buffer, int size, const char *filename)
{
    char path[4096], line[1024], *p, *eq;
    const char *value = deflt ? deflt : "";
    int in_section = 0, len;
    FILE *f;

    snprintf(path, sizeof path, "%s", filename);
    for (p = path; *p; p++) if (*p == '\\') *p = '/';
    f = fopen(path, "r");
    while (f && fgets(line, sizeof line, f)) {
        p = trim(line);
        if (*p == '[') {
            if ((eq = strchr(p, ']'))) *eq = 0;
            in_section = strcasecmp(p + 1, section) == 0;
        } else if (in_section && (eq = strchr(p, '='))) {
            *eq = 0;
            if (strcasecmp(trim(p), key) == 0) { value = trim(eq + 1); break; }
        }
    }
    if (size <= 0) { if (f) fclose(f); return 0; }
    len = (int)strlen(value);
    if (len > size - 1) len = size - 1;
    memmove(buffer, value, len);
    buffer[len] = 0;
    if (f) fclose(f);
    return len;
}
