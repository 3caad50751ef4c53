/* Stand-in for kernel32.dll's WriteProfileString (Form1.vb's Declare), built into
   libkernel32.so. Records "key=value" under "[section]" in win.ini in the folder named by
   the windir environment setting, replacing the key when it is there already.
   Answers 1 on success, 0 on failure. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

int WriteProfileString(const char *lpszSection, const char *lpszKeyName, const char *lpszString)
{
    const char *windir = getenv("windir");
    char path[4096], line[4096], *old = NULL;
    size_t klen, len = 0;
    long size;
    FILE *f;
    int in = 0, done = 0;
    char *p, *e;

    if (windir == NULL || lpszSection == NULL || lpszKeyName == NULL || lpszString == NULL)
        return 0;
    snprintf(path, sizeof path, "%s/win.ini", windir);
    for (p = path; *p; p++)
        if (*p == '\\')
            *p = '/';
    klen = strlen(lpszKeyName);

    /* Read what is there already. */
    f = fopen(path, "rb");
    if (f != NULL) {
        fseek(f, 0, SEEK_END);
        size = ftell(f);
        fseek(f, 0, SEEK_SET);
        old = malloc(size + 1);
        if (old == NULL) {
            fclose(f);
            return 0;
        }
        len = fread(old, 1, size, f);
        old[len] = 0;
        fclose(f);
    }

    f = fopen(path, "wb");
    if (f == NULL) {
        free(old);
        return 0;
    }
    for (p = old; p != NULL && *p; p = e) {
        e = strchr(p, '\n');
        e = e ? e + 1 : p + strlen(p);
        snprintf(line, sizeof line, "%.*s", (int)(e - p), p);
        line[strcspn(line, "\r\n")] = 0;
        if (line[0] == '[') {
            if (in && !done) {
                fprintf(f, "%s=%s\r\n", lpszKeyName, lpszString);
                done = 1;
            }
            in = strncasecmp(line + 1, lpszSection, strlen(lpszSection)) == 0
                 && line[1 + strlen(lpszSection)] == ']';
        } else if (in && !done && strncasecmp(line, lpszKeyName, klen) == 0 && line[klen] == '=') {
            fprintf(f, "%s=%s\r\n", lpszKeyName, lpszString);
            done = 1;
            continue;
        }
        fprintf(f, "%s\r\n", line);
    }
    if (!done) {
        if (!in)
            fprintf(f, "[%s]\r\n", lpszSection);
        fprintf(f, "%s=%s\r\n", lpszKeyName, lpszString);
    }
    free(old);
    return fclose(f) == 0;
}
