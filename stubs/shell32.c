/* Stand-in for Windows' shell32.dll: SHChangeNotify alone. There is no shell here to tell of a
   change, so the notification is written to standard error. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include "wide.h"

#define SHCNF_TYPE 0xFF
#define SHCNF_PATHW 0x5

void SHChangeNotify(int32_t event, uint32_t flags, const void *item1, const void *item2)
{
    if ((flags & SHCNF_TYPE) == SHCNF_PATHW && item1) {
        char *path = utf16_to_utf8(item1);
        fprintf(stderr, "SHChangeNotify: event 0x%x on %s\n", (unsigned)event, path);
        free(path);
    } else {
        fprintf(stderr, "SHChangeNotify: event 0x%x\n", (unsigned)event);
    }
}
