/*
 * Plain stand-in for the native backend engine (see fensara.h): pivot tables, text blocks,
 * footnotes and the XML workspace.
 */
#include <stdlib.h>
#include <string.h>
#include "fensara.h"

void output_reset(void)
{
}

void output_end_procedure(void)
{
}
