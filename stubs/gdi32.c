/* Stand-in for gdi32.dll's AddFontResource (Form1.vb's Declare), built into libgdi32.so.
   Answers the number of fonts in the file: 0 when it cannot be read, the count of a
   TrueType collection ("ttcf"), else 1. */
#include <stdio.h>
#include <string.h>

int AddFontResource(const char *lpFileName)
{
    char path[4096];
    unsigned char head[12];
    FILE *f;
    size_t i, n;
    int fonts = 0;

    if (lpFileName == NULL)
        return 0;
    /* The program passes a Windows path. */
    for (i = 0; lpFileName[i] && i < sizeof path - 1; i++)
        path[i] = lpFileName[i] == '\\' ? '/' : lpFileName[i];
    path[i] = 0;
    f = fopen(path, "rb");
    if (f == NULL)
        return 0;
    n = fread(head, 1, sizeof head, f);
    fclose(f);
    if (n == sizeof head && memcmp(head, "ttcf", 4) == 0)
        fonts = (head[8] << 24) | (head[9] << 16) | (head[10] << 8) | head[11];
    else
        fonts = 1;
    return fonts;
}
