/*
 * Plain stand-in for the native backend engine (see fensara.h): commands, the active dataset's
 * dictionary, cursors and procedures.
 */
#include <ctype.h>
#include <stdlib.h>
#include <string.h>
#include "fensara.h"

/* ---- commands ---- */

static char *queued;          /* command parts queued before the Submit that ends them */

/* Acts on SET UNICODE ON|OFF, SPLIT FILE BY v1 v2 | OFF and WEIGHT BY v | OFF. */
static int run_command(char *cmd)
{
    char *words[64];
    int n = 0;
    for (char *w = strtok(cmd, " \t\r\n"); w && n < 64; w = strtok(NULL, " \t\r\n"))
        words[n++] = w;
    /* the command terminator */
    if (n) {
        char *last = words[n - 1];
        size_t len = strlen(last);
        if (last[len - 1] == '.') {
            last[len - 1] = '\0';
            if (len == 1)
                n--;
        }
    }
    if (n >= 2 && streq_nocase(words[0], "set") && streq_nocase(words[1], "unicode")) {
        if (n != 3 || !(streq_nocase(words[2], "on") || streq_nocase(words[2], "off")))
            return E_COMMAND;
        S.utf8 = streq_nocase(words[2], "on");
    } else if (n >= 2 && streq_nocase(words[0], "split") && streq_nocase(words[1], "file")) {
        if (n == 3 && streq_nocase(words[2], "off")) {
            sl_clear(&S.split);
            return E_OK;
        }
        if (n < 4 || !streq_nocase(words[2], "by"))
            return E_COMMAND;
        for (int i = 3; i < n; i++)
            if (!ds_var(S.active, words[i]))
                return E_VAR_NAME;
        sl_clear(&S.split);
        for (int i = 3; i < n; i++)
            sl_add(&S.split, words[i]);
    } else if (n >= 1 && streq_nocase(words[0], "weight")) {
        if (n == 2 && streq_nocase(words[1], "off")) {
            xfree_str(&S.weight);
            return E_OK;
        }
        if (n != 3 || !streq_nocase(words[1], "by"))
            return E_COMMAND;
        variable *v = ds_var(S.active, words[2]);
        if (!v)
            return E_VAR_NAME;
        if (v->type)
            return E_COMMAND;
        free(S.weight);
        S.weight = xstrdup(words[2]);
    }
    return E_OK;
}

EXPORT int QueueCommandPart(const char *line, int length)
{
    if (!S.running)
        return E_NOT_RUNNING;
    size_t old = queued ? strlen(queued) : 0;
    queued = realloc(queued, old + length + 2);
    memcpy(queued + old, line, length);
    queued[old + length] = ' ';
    queued[old + length + 1] = '\0';
    return E_OK;
}

/* Logs the queued parts and this command as one command, then acts on it. */
EXPORT int Submit(const char *command, int length)
{
    if (!S.running)
        return E_NOT_RUNNING;
    QueueCommandPart(command, length);
    char *cmd = queued;
    queued = NULL;
    out_printf("%s\n", cmd);
    int rc = run_command(cmd);
    free(cmd);
    return rc;
}

EXPORT int PostFensaraOutput(const char *text, int length)
{
    if (!S.running)
        return E_NOT_RUNNING;
    out_printf("%.*s\n", length, text);
    return E_OK;
}

/* ---- procedures ---- */

EXPORT int StartProcedure(const char *procName)
{
    if (!S.running)
        return E_NOT_RUNNING;
    if (S.procedure)
        return E_PROCEDURE_ACTIVE;
    S.procedure = xstrdup(procName);
    return E_OK;
}

EXPORT int HasProcedure(void)
{
    return S.procedure ? 1 : 0;
}

/* Writes the procedure's output: its name, then its tables, text blocks and notes. */
EXPORT int EndProcedure(void)
{
    if (!S.procedure)
        return E_NO_PROCEDURE;
    out_printf("Procedure %s\n", S.procedure);
    output_end_procedure();
    xfree_str(&S.procedure);
    return E_OK;
}

void core_reset(void)
{
    xfree_str(&queued);
}
