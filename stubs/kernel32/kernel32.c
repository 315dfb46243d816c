/* Stand-in for kernel32.dll, which Linux lacks: GetPrivateProfileStringW as
   EvdelixBackup's GetINI calls it under Mono. Mono hands each ByVal String of
   that Declare over as a UTF-8 char buffer and copies the buffer back into the
   string, so all strings here are char*. Built as libkernel32.so beside
   DravaDor.exe. */
#include <stdio.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>

static char *trim(char *s)
{
    char *end;
    while (isspace((unsigned char)*s)) s++;
    end = s + strlen(s);
    while (end > s && isspace((unsigned char)end[-1])) *--end = '\0';
    return s;
}

/* Copies at most nSize-1 characters, never past nSize bytes; returns the characters copied. */
static int copy_value(const char *value, char *ret, int nSize)
{
    int bytes = 0, chars = 0, len;
    if (nSize <= 0) return 0;
    while (value[bytes] && chars < nSize - 1) {
        len = 1;
        while ((value[bytes + len] & 0xC0) == 0x80) len++;
        if (bytes + len > nSize - 1) break;
        bytes += len;
        chars++;
    }
    memcpy(ret, value, bytes);
    ret[bytes] = '\0';
    return chars;
}

int GetPrivateProfileStringW(const char *lpAppName, const char *lpKeyName, const char *lpDefault,
                             char *lpReturnedString, int nSize, const char *lpFileName)
{
    char path[4096], line[4096], *p, *eq;
    int inSection = 0;
    FILE *f;
    snprintf(path, sizeof path, "%s", lpFileName);
    for (p = path; *p; p++)
        if (*p == '\\') *p = '/';
    f = fopen(path, "r");
    if (f) {
        while (fgets(line, sizeof line, f)) {
            p = trim(line);
            if (*p == '[') {
                eq = strchr(p, ']');
                if (eq) *eq = '\0';
                inSection = strcasecmp(trim(p + 1), lpAppName) == 0;
            } else if (inSection && (eq = strchr(p, '=')) != NULL) {
                *eq = '\0';
                if (strcasecmp(trim(p), lpKeyName) == 0) {
                    fclose(f);
                    return copy_value(trim(eq + 1), lpReturnedString, nSize);
                }
            }
        }
        fclose(f);
    }
    return copy_value(lpDefault ? lpDefault : "", lpReturnedString, nSize);
}
