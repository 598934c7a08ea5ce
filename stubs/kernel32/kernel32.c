/* Stand-in for kernel32's GetPrivateProfileStringW (the Windows INI API), which
   Fnc_InfraPelronoNotes.vb declares and which Mono can't reach off Windows.
   Build: gcc -shared -fPIC -o libkernel32.so kernel32.c; Mono finds it through
   LD_LIBRARY_PATH. Mono passes a Declare's ByVal String parameters (VBByRefStr) as
   UTF-8 char* whatever the charset, and reads the returned buffer back as UTF-8,
   so every string here is UTF-8; the count returned is in UTF-16 characters. */
#include <stdio.h>
#include <stdint.h>
#include <string.h>
#include <strings.h>

static char *trim(char *s, char *end)
{
    while (s < end && (*s == ' ' || *s == '\t')) s++;
    while (end > s && (end[-1] == ' ' || end[-1] == '\t' || end[-1] == '\r' || end[-1] == '\n')) end--;
    *end = 0;
    return s;
}

int32_t GetPrivateProfileStringW(const char *section, const char *key, const char *def,
                                 char *ret, int32_t size, const char *file)
{
    char path[4096], line[4096];
    const char *value = def ? def : "";
    int in_section = 0;
    int32_t n = 0, count = 0;
    size_t i;
    FILE *f;

    /* Windows paths: "\" is read as "/". */
    for (i = 0; file && file[i] && i < sizeof(path) - 1; i++)
        path[i] = file[i] == '\\' ? '/' : file[i];
    path[i] = 0;

    f = section && key ? fopen(path, "r") : NULL;
    while (f && fgets(line, sizeof(line), f)) {
        char *s = trim(line, line + strlen(line)), *p;
        if (*s == '[') {
            p = strchr(s, ']');
            in_section = p && (size_t)(p - s - 1) == strlen(section)
                         && strncasecmp(s + 1, section, strlen(section)) == 0;
        } else if (in_section && (p = strchr(s, '=')) != NULL && strcasecmp(trim(s, p), key) == 0) {
            value = trim(p + 1, p + 1 + strlen(p + 1));
            break;
        }
    }

    /* At most size-1 characters and a terminating zero; the count leaves out the zero. */
    for (; size > 0 && value[n] && n < size - 1; n++) {
        ret[n] = value[n];
        if (((unsigned char)value[n] & 0xC0) != 0x80) count += ((unsigned char)value[n] >= 0xF0) ? 2 : 1;
    }
    if (size > 0) ret[n] = 0;
    if (f) fclose(f);
    return count;
}
