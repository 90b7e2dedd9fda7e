/* Stand-in for the call the program makes into Windows' ole32.dll, not Windows: IIDFromString
 * parses a braced GUID. Built by stubs/run into libole32.so, which Mono opens for "ole32.dll". */
#include <stdio.h>
#include <string.h>

#define CO_E_IIDSTRING ((int)0x800401F4)

typedef struct {
    unsigned int Data1;
    unsigned short Data2, Data3;
    unsigned char Data4[8];
} GUID;

/* lpsz arrives as Mono passes a VB string: UTF-8. */
int IIDFromString(const char *lpsz, GUID *lpiid)
{
    unsigned int d1, d2, d3, b[8];
    int end = 0;
    if (!lpsz || strlen(lpsz) != 38 ||
        sscanf(lpsz, "{%8x-%4x-%4x-%2x%2x-%2x%2x%2x%2x%2x%2x}%n", &d1, &d2, &d3,
               &b[0], &b[1], &b[2], &b[3], &b[4], &b[5], &b[6], &b[7], &end) != 11 || end != 38)
        return CO_E_IIDSTRING;
    for (int i = 0; i < 38; i++) {
        if (i == 0 || i == 37 || i == 9 || i == 14 || i == 19 || i == 24)
            continue;
        if (!strchr("0123456789abcdefABCDEF", lpsz[i]))
            return CO_E_IIDSTRING;
    }
    lpiid->Data1 = d1;
    lpiid->Data2 = (unsigned short)d2;
    lpiid->Data3 = (unsigned short)d3;
    for (int i = 0; i < 8; i++)
        lpiid->Data4[i] = (unsigned char)b[i];
    return 0;
}
