/*
 * Plain stand-in for the native backend engine (see fensara.h): datasets in a data step.
 */
#include <stdlib.h>
#include <string.h>
#include "fensara.h"

void datastep_reset(void)
{
}

EXPORT int EndDataStep(void)
{
    return E_OK;
}
