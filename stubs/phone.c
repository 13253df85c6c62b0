/* Stand-in for the Windows Mobile device's phone.dll: PhoneMakeCall takes the call by writing it down. */
#include <stdio.h>
#include <stdlib.h>
#include "utf16.h"

typedef struct {
    int cbSize, dwFlags;
    const uint16_t *pszDestAddress, *pszAppName, *pszCalledParty, *pszComment;
} PHONEMAKECALLINFO;

/* prints the destination address and the application name, and appends them to PHONE_LOG when set */
intptr_t PhoneMakeCall(PHONEMAKECALLINFO *ppmci)
{
    char sDest[1024], sApp[256];
    const char *sLog = getenv("PHONE_LOG");
    FILE *fLog;

    utf8(ppmci->pszDestAddress, sDest, sizeof sDest);
    utf8(ppmci->pszAppName, sApp, sizeof sApp);
    printf("%s %s\n", sDest, sApp);
    fflush(stdout);
    if (sLog && (fLog = fopen(sLog, "a"))) {
        fprintf(fLog, "%s %s\n", sDest, sApp);
        fclose(fLog);
    }
    return 0;
}
