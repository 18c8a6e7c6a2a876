/*
 * Plain stand-in for the native backend engine (see fensara.h): commands, the active dataset's
 * dictionary, cursors and procedures.
 */
#include <stdlib.h>
#include <string.h>
#include "fensara.h"

void core_reset(void)
{
}
