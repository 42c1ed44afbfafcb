/* Stand-in for the part of Windows' mpr.dll that Elletra calls, built as libmpr.so, which Mono
   binds to "mpr.dll". The table of mapped drives is the environment: MPR_Z holds the remote name
   of drive "Z:". */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

int WNetGetConnectionA(const char *local, char *remote, int *length)
{
    char name[8];
    const char *value;
    int need;

    if (local[0] == '\0')
        return 2250; /* ERROR_NOT_CONNECTED */
    snprintf(name, sizeof name, "MPR_%c", toupper((unsigned char)local[0]));
    value = getenv(name);
    if (value == NULL)
        return 2250;
    need = (int)strlen(value) + 1;
    if (*length < need) {
        *length = need;
        return 234; /* ERROR_MORE_DATA */
    }
    memcpy(remote, value, need);
    return 0; /* NO_ERROR */
}
