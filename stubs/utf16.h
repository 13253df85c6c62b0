/* Shared by the stand-ins for the Windows Mobile device's libraries: UTF-16 strings to UTF-8, through iconv. */
#include <iconv.h>
#include <stdint.h>

static char *utf8(const uint16_t *sText, char *sOut, size_t iSize)
{
    size_t iLength = 0, iOutLeft = iSize - 1;
    char *pIn = (char *)sText, *pOut = sOut;
    iconv_t cd = iconv_open("UTF-8", "UTF-16LE");

    while (sText && sText[iLength]) iLength++;
    iLength *= 2;
    iconv(cd, &pIn, &iLength, &pOut, &iOutLeft);
    iconv_close(cd);
    *pOut = 0;
    return sOut;
}
