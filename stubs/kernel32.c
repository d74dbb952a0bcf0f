/* Stand-in for the Windows kernel32 DLL, for running the connector under Mono on Linux.
 * It holds GetPrivateProfileStringA only, the one kernel32 function that a job calls, and reads
 * real INI files: section and key match without regard to case, the value is trimmed, a
 * backslash in the path is taken as '/'. */
#include <ctype.h>
#include <stdio.h>
#include <string.h>
#include <strings.h>

static char *trim(char *s)
{
    char *end = s + strlen(s);
    while (isspace((unsigned char)*s)) s++;
    while (end > s && isspace((unsigned char)end[-1])) end--;
    *end = '\0';
    return s;
}

/* Copies the value of key in section, or lpDefault when there is none, into the buffer of nSize
 * bytes and returns the count copied, without the terminator. */
int GetPrivateProfileStringA(const char *lpAppName, const char *lpKeyName, const char *lpDefault,
                             char *lpReturnedString, int nSize, const char *lpFileName)
{
    char path[4096], line[4096], *p, *eq;
    const char *found = lpDefault ? lpDefault : "";
    int inSection = 0, n;
    FILE *f;

    snprintf(path, sizeof path, "%s", lpFileName);
    for (p = path; *p; p++)
        if (*p == '\\') *p = '/';
    f = fopen(path, "r");
    while (f && fgets(line, sizeof line, f)) {
        p = trim(line);
        if (*p == '[') {
            if ((eq = strchr(p, ']'))) *eq = '\0';
            inSection = strcasecmp(trim(p + 1), lpAppName) == 0;
        } else if (inSection && (eq = strchr(p, '='))) {
            *eq = '\0';
            if (strcasecmp(trim(p), lpKeyName) == 0) {
                found = trim(eq + 1);
                break;
            }
        }
    }
    if (nSize <= 0) n = 0;
    else {
        n = (int)strlen(found);
        if (n > nSize - 1) n = nSize - 1;
        memcpy(lpReturnedString, found, n);
        lpReturnedString[n] = '\0';
    }
    if (f) fclose(f);
    return n;
}
