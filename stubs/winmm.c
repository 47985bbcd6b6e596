/* Stand-in for winmm.dll, which Windows alone has: mmioStringToFOURCCA, the one call that
   AVI_APIs declares. Packs up to four characters into a FOURCC, padded with spaces. */
#include <ctype.h>
#include <stdint.h>

#define MMIO_TOUPPER 0x0010

uint32_t mmioStringToFOURCCA(const char *sz, unsigned uFlags)
{
    uint32_t fourcc = 0;
    int i;
    for (i = 0; i < 4; i++) {
        unsigned char c = sz && *sz ? (unsigned char)*sz++ : ' ';
        if (uFlags & MMIO_TOUPPER)
            c = (unsigned char)toupper(c);
        fourcc |= (uint32_t)c << (8 * i);
    }
    return fourcc;
}
