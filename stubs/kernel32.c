/* Stand-in for Windows' kernel32.dll under Mono: GetPrivateProfileString, the one profile call the library makes.
   Built by src/notifydatalayer.vbproj into libkernel32.so beside the library; strings are UTF-8. */
#include <ctype.h>
#include <stdio.h>
#include <string.h>
#include <strings.h>

static char *trim(char *s) {
    char *e;
    while (isspace((unsigned char)*s)) s++;
    e = s + strlen(s);
    while (e > s && isspace((unsigned char)e[-1])) *--e = 0;
    return s;
}

int GetPrivateProfileString(const char *section, const char *key, const char *def, char *out, int size, const char *file) {
    char path[4096], line[4096], *p, *eq;
    const char *value = def ? def : "";
    int in = 0, n;
    FILE *f;
    snprintf(path, sizeof path, "%s", file);
    for (p = path; *p; p++)
        if (*p == '\\') *p = '/';
    f = fopen(path, "r");
    while (f && fgets(line, sizeof line, f)) {
        p = trim(line);
        if (*p == '[' && (eq = strchr(p, ']'))) {
            *eq = 0;
            in = strcasecmp(trim(p + 1), section) == 0;
        } else if (in && (eq = strchr(p, '='))) {
            *eq = 0;
            if (strcasecmp(trim(p), key) == 0) {
                value = trim(eq + 1);
                break;
            }
        }
    }
    n = strlen(value);
    if (n > size - 1) n = size - 1;
    if (n < 0) n = 0;
    if (size > 0) {
        memcpy(out, value, n);
        out[n] = 0;
    }
    if (f) fclose(f);
    return n;
}
