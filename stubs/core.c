/*
 * Plain stand-in for the native backend engine (see fensara.h): commands, the active dataset's
 * dictionary, cursors and procedures.
 */
#include <ctype.h>
#include <math.h>
#include <float.h>
#include <stdlib.h>
#include <string.h>
#include "fensara.h"

/* ---- commands ---- */

static char *queued;          /* command parts queued before the Submit that ends them */
#define END_OF_COMMAND '\x1e'  /* follows a queued part that ends with a period */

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
    int end = length;
    while (end > 0 && isspace((unsigned char)line[end - 1]))
        end--;
    queued = realloc(queued, old + length + 2);
    memcpy(queued + old, line, length);
    queued[old + length] = end > 0 && line[end - 1] == '.' ? END_OF_COMMAND : ' ';
    queued[old + length + 1] = '\0';
    return E_OK;
}

/* Logs and acts on each command of the queued parts and this one in turn, the parts of a
   command joined by blanks. Returns the first error level. */
EXPORT int Submit(const char *command, int length)
{
    if (!S.running)
        return E_NOT_RUNNING;
    QueueCommandPart(command, length);
    char *all = queued;
    queued = NULL;
    int rc = E_OK;
    for (char *cmd = all, *end; *cmd; cmd = end + 1) {
        end = strchr(cmd, END_OF_COMMAND);
        if (!end)
            end = cmd + strlen(cmd) - 1;   /* the blank after the last part */
        *end = '\0';
        out_printf("%s\n", cmd);
        int level = run_command(cmd);
        if (rc == E_OK)
            rc = level;
    }
    free(all);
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

/* Marks a change of split group in the procedure's output. */
EXPORT int SplitChange(const char *procName)
{
    if (!S.procedure || !procName || strcmp(procName, S.procedure) != 0)
        return E_NO_PROCEDURE;
    out_printf("Split group change\n");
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


/* ---- the active dataset's dictionary ---- */

/* The active dataset's variable at index, or NULL with *err set. */
static variable *active_var(int index, int *err)
{
    if (!S.running) {
        *err = E_NOT_RUNNING;
        return NULL;
    }
    if (index < 0 || index >= S.active->nvars) {
        *err = E_VAR_INDEX;
        return NULL;
    }
    *err = E_OK;
    return &S.active->vars[index];
}

/* A malloc'd array of malloc'd copies of the list's strings. */
static char **str_array(const strlist *l)
{
    char **a = malloc(sizeof(char *) * (l->n + 1));
    for (int i = 0; i < l->n; i++)
        a[i] = xstrdup(l->items[i]);
    return a;
}

EXPORT unsigned int GetVariableCount(int *err)
{
    *err = S.running ? E_OK : E_NOT_RUNNING;
    return S.running ? S.active->nvars : 0;
}

EXPORT int GetRowCount(int *err)
{
    *err = S.running ? E_OK : E_NOT_RUNNING;
    return S.running ? S.active->ncases : 0;
}

EXPORT const char *GetVariableName(int index, int *err)
{
    variable *v = active_var(index, err);
    return v ? v->name : NULL;
}

EXPORT const char *GetVariableLabel(int index, int *err)
{
    variable *v = active_var(index, err);
    return v ? v->label : NULL;
}

EXPORT int GetVariableType(int index, int *err)
{
    variable *v = active_var(index, err);
    return v ? v->type : 0;
}

EXPORT int GetVariableMeasurementLevel(int index, int *err)
{
    variable *v = active_var(index, err);
    return v ? v->measure : 0;
}

/* The format as text, such as F8.2 or A10, by the FIELD_Type codes. */
EXPORT const char *GetVariableFormat(int index, int *err)
{
    static const char *names[] = {
        "", "A", "AHEX", "COMMA", "DOLLAR", "F", "IB", "IBHEX", "P", "PIB", "PK", "RB", "RBHEX",
        "", "", "Z", "N", "E", "", "", "DATE", "TIME", "DATETIME", "ADATE", "JDATE", "DTIME",
        "WKDAY", "MONTH", "MOYR", "QYR", "WKYR", "PCT", "DOT", "CCA", "CCB", "CCC", "CCD", "CCE",
        "EDATE", "SDATE"
    };
    static char buf[32];
    variable *v = active_var(index, err);
    if (!v)
        return NULL;
    const char *name = v->fmt_type > 0 && v->fmt_type < 40 ? names[v->fmt_type] : "F";
    if (v->type)
        snprintf(buf, sizeof buf, "%s%d", name, v->fmt_width);
    else
        snprintf(buf, sizeof buf, "%s%d.%d", name, v->fmt_width, v->fmt_dec);
    return buf;
}

EXPORT int GetVariableFormatType(int index, int *type, int *width, int *dec)
{
    int err;
    variable *v = active_var(index, &err);
    if (v) {
        *type = v->fmt_type;
        *width = v->fmt_width;
        *dec = v->fmt_dec;
    }
    return err;
}

EXPORT int GetVarNMissingValues(int index, int *format, double *v1, double *v2, double *v3)
{
    int err;
    variable *v = active_var(index, &err);
    if (v) {
        *format = v->miss_format;
        *v1 = v->nmiss[0];
        *v2 = v->nmiss[1];
        *v3 = v->nmiss[2];
    }
    return err;
}

/* Each value goes into a buffer of 9 bytes that the caller zeroed. */
EXPORT int GetVarCMissingValues(int index, int *format, char *v1, char *v2, char *v3)
{
    int err;
    variable *v = active_var(index, &err);
    if (v) {
        char *out[3] = {v1, v2, v3};
        *format = v->miss_format;
        for (int i = 0; i < v->miss_format && i < 3; i++)
            strncpy(out[i], v->cmiss[i], 8);
    }
    return err;
}

/* Values in a malloc'd array of doubles, labels in one of malloc'd strings. */
EXPORT int GetNValueLabels(int index, double **values, char ***labels, int *n)
{
    int err;
    variable *v = active_var(index, &err);
    if (!v)
        return err;
    *values = malloc(sizeof(double) * (v->nlabels + 1));
    *labels = malloc(sizeof(char *) * (v->nlabels + 1));
    for (int i = 0; i < v->nlabels; i++) {
        (*values)[i] = v->labels[i].num;
        (*labels)[i] = xstrdup(v->labels[i].label);
    }
    *n = v->nlabels;
    return E_OK;
}

/* Frees the labels and both arrays. */
EXPORT int FreeNValueLabels(double *values, char **labels, int n)
{
    free(values);
    FreeStringArray(labels, n);
    return E_OK;
}

EXPORT int GetCValueLabels(int index, char ***values, char ***labels, int *n)
{
    int err;
    variable *v = active_var(index, &err);
    if (!v)
        return err;
    *values = malloc(sizeof(char *) * (v->nlabels + 1));
    *labels = malloc(sizeof(char *) * (v->nlabels + 1));
    for (int i = 0; i < v->nlabels; i++) {
        (*values)[i] = xstrdup(v->labels[i].str);
        (*labels)[i] = xstrdup(v->labels[i].label);
    }
    *n = v->nlabels;
    return E_OK;
}

EXPORT int FreeCValueLabels(char **values, char **labels, int n)
{
    FreeStringArray(values, n);
    FreeStringArray(labels, n);
    return E_OK;
}

static void attr_names(const attrlist *l, char ***names, int *n)
{
    *names = malloc(sizeof(char *) * (l->n + 1));
    for (int i = 0; i < l->n; i++)
        (*names)[i] = xstrdup(l->items[i].name);
    *n = l->n;
}

static int attr_values(attrlist *l, const char *name, char ***values, int *n)
{
    attribute *a = attr_find(l, name ? name : "");
    if (!a)
        return E_NOT_FOUND;
    *values = str_array(&a->values);
    *n = a->values.n;
    return E_OK;
}

EXPORT int GetVarAttributeNames(int index, char ***names, int *n)
{
    int err;
    variable *v = active_var(index, &err);
    if (v)
        attr_names(&v->attrs, names, n);
    return err;
}

EXPORT int GetVarAttributes(int index, const char *attrName, char ***values, int *n)
{
    int err;
    variable *v = active_var(index, &err);
    return v ? attr_values(&v->attrs, attrName, values, n) : err;
}

EXPORT int FreeAttributeNames(char **names, int n)
{
    FreeStringArray(names, n);
    return E_OK;
}

EXPORT int FreeAttributes(char **values, int n)
{
    FreeStringArray(values, n);
    return E_OK;
}

EXPORT int GetDataFileAttributeNames(char ***names, int *n)
{
    if (!S.running)
        return E_NOT_RUNNING;
    attr_names(&S.active->attrs, names, n);
    return E_OK;
}

EXPORT int GetDataFileAttributes(const char *attrName, char ***values, int *n)
{
    return S.running ? attr_values(&S.active->attrs, attrName, values, n) : E_NOT_RUNNING;
}

/* "" when no weight variable is set. */
EXPORT const char *GetWeightVar(int *err)
{
    *err = S.running ? E_OK : E_NOT_RUNNING;
    return S.weight ? S.weight : "";
}

EXPORT strlist *GetSplitVariableNames(int *err)
{
    if (!S.running) {
        *err = E_NOT_RUNNING;
        return NULL;
    }
    strlist *l = sl_new();
    sl_copy(l, &S.split);
    *err = E_OK;
    return l;
}

EXPORT int GetSystemMissingValue(double *sysMissing)
{
    *sysMissing = SYSMIS;
    return E_OK;
}

/* The lowest value above system-missing and the highest value. */
EXPORT int GetFENSARALowHigh(double *low, double *high)
{
    *low = nextafter(SYSMIS, 0);
    *high = DBL_MAX;
    return E_OK;
}

EXPORT strlist *GetMultiResponseSetNames(int *err)
{
    if (!S.running) {
        *err = E_NOT_RUNNING;
        return NULL;
    }
    strlist *l = sl_new();
    for (int i = 0; i < S.active->nsets; i++)
        sl_add(l, S.active->sets[i].name);
    *err = E_OK;
    return l;
}

/* Label and counted value are malloc'd (the caller frees them with FreeString). */
EXPORT void GetMultiResponseSet(const char *name, char **label, int *code, char **counted,
                                int *type, strlist **vars, int *err)
{
    *err = S.running ? E_NOT_FOUND : E_NOT_RUNNING;
    for (int i = 0; S.running && i < S.active->nsets; i++) {
        mrset *m = &S.active->sets[i];
        if (name && strcmp(m->name, name) == 0) {
            *label = xstrdup(m->label);
            *code = m->code;
            *counted = xstrdup(m->counted);
            *type = m->type;
            *vars = sl_new();
            sl_copy(*vars, &m->vars);
            *err = E_OK;
        }
    }
}

/* The ...InProcDS forms read the same active dataset. */
EXPORT int GetRowCountInProcDS(int *err) { return GetRowCount(err); }
EXPORT unsigned int GetVariableCountInProcDS(int *err) { return GetVariableCount(err); }
EXPORT const char *GetVariableNameInProcDS(int i, int *err) { return GetVariableName(i, err); }
EXPORT const char *GetVariableLabelInProcDS(int i, int *err) { return GetVariableLabel(i, err); }
EXPORT int GetVariableTypeInProcDS(int i, int *err) { return GetVariableType(i, err); }
EXPORT const char *GetVariableFormatInProcDS(int i, int *err) { return GetVariableFormat(i, err); }
EXPORT int GetVariableMeasurementLevelInProcDS(int i, int *err) { return GetVariableMeasurementLevel(i, err); }

EXPORT int GetVariableFormatTypeInProcDS(int i, int *type, int *width, int *dec)
{
    return GetVariableFormatType(i, type, width, dec);
}

EXPORT int GetVarNMissingValuesInProcDS(int i, int *format, double *v1, double *v2, double *v3)
{
    return GetVarNMissingValues(i, format, v1, v2, v3);
}

EXPORT int GetVarCMissingValuesInProcDS(int i, int *format, char *v1, char *v2, char *v3)
{
    return GetVarCMissingValues(i, format, v1, v2, v3);
}

EXPORT int GetVarAttributeNamesInProcDS(int i, char ***names, int *n)
{
    return GetVarAttributeNames(i, names, n);
}

EXPORT int GetVarAttributesInProcDS(int i, const char *attrName, char ***values, int *n)
{
    return GetVarAttributes(i, attrName, values, n);
}

EXPORT int GetDataFileAttributeNamesInProcDS(char ***names, int *n)
{
    return GetDataFileAttributeNames(names, n);
}

EXPORT int GetDataFileAttributesInProcDS(const char *attrName, char ***values, int *n)
{
    return GetDataFileAttributes(attrName, values, n);
}

EXPORT strlist *GetMultiResponseSetNamesInProcDS(int *err)
{
    return GetMultiResponseSetNames(err);
}

EXPORT void GetMultiResponseSetInProcDS(const char *name, char **label, int *code, char **counted,
                                        int *type, strlist **vars, int *err)
{
    GetMultiResponseSet(name, label, code, counted, type, vars, err);
}

/* ---- the case cursor ---- */

static struct {
    char access;              /* 'R' read, 'W' write, 'A' append; 0 when no cursor is open */
    int pos;                  /* the current case, -1 before the first */
    int end_split;            /* NextCase stopped at the end of a split group */
    int nnew;                 /* write: variables defined, not yet committed */
    variable *newvars;
    int nrow;                 /* values set for the current or the new case */
    cell *row;
    unsigned char *row_set;
} cur;

static void row_clear(void)
{
    for (int i = 0; i < cur.nrow; i++)
        free(cur.row[i].str);
    free(cur.row);
    free(cur.row_set);
    cur.row = NULL;
    cur.row_set = NULL;
    cur.nrow = 0;
}

static void newvars_clear(void)
{
    dataset tmp = {.nvars = cur.nnew, .vars = cur.newvars};
    while (tmp.nvars)
        ds_delete_var(&tmp, 0);
    free(cur.newvars);
    cur.newvars = NULL;
    cur.nnew = 0;
}

static int cursor_check(char access)
{
    if (!S.running)
        return E_NOT_RUNNING;
    if (!cur.access)
        return E_NO_CURSOR;
    if (access && cur.access != access)
        return E_CURSOR_ACCESS;
    return E_OK;
}

EXPORT int MakeCaseCursor(const char *accessType)
{
    if (!S.running)
        return E_NOT_RUNNING;
    if (cur.access)
        return E_CURSOR_OPEN;
    if (!accessType || !strchr("RWA", accessType[0]) || !accessType[0])
        return E_CURSOR_ACCESS;
    cur.access = accessType[0];
    cur.pos = -1;
    cur.end_split = 0;
    return E_OK;
}

EXPORT int HasCursor(int *hasCur)
{
    *hasCur = cur.access ? 1 : 0;
    return E_OK;
}

EXPORT int RemoveCaseCursor(void)
{
    int rc = cursor_check(0);
    row_clear();
    newvars_clear();
    cur.access = 0;
    return rc;
}

/* True when a split variable differs between cases a and b. */
static int split_differs(int a, int b)
{
    for (int i = 0; i < S.split.n; i++) {
        int v = ds_var_index(S.active, S.split.items[i]);
        if (v < 0)
            continue;
        cell *x = &S.active->cases[a][v], *y = &S.active->cases[b][v];
        if (S.active->vars[v].type ? strcmp(x->str, y->str) != 0 : x->num != y->num)
            return 1;
    }
    return 0;
}

/* Moves to the next case. At the end of a split group it stops once with E_END_SPLIT, and the
   next call reads on into the next group. Past the last case it gives E_END_OF_CASES. */
EXPORT int NextCase(void)
{
    int rc = cursor_check(0);
    if (rc)
        return rc;
    if (cur.access == 'A')
        return E_CURSOR_ACCESS;
    row_clear();
    if (cur.pos + 1 >= S.active->ncases)
        return E_END_OF_CASES;
    if (cur.pos >= 0 && !cur.end_split && split_differs(cur.pos, cur.pos + 1)) {
        cur.end_split = 1;
        return E_END_SPLIT;
    }
    cur.end_split = 0;
    cur.pos++;
    return E_OK;
}

EXPORT int IsEndSplit(int *endSplit)
{
    int rc = cursor_check(0);
    *endSplit = rc ? 0 : cur.end_split;
    return rc;
}

/* The number of cases read so far. */
EXPORT int GetCursorPosition(int *curPos)
{
    int rc = cursor_check(0);
    *curPos = rc ? 0 : cur.pos + 1;
    return rc;
}

EXPORT int ResetDataPass(void)
{
    int rc = cursor_check(0);
    if (rc)
        return rc;
    row_clear();
    cur.pos = -1;
    cur.end_split = 0;
    return E_OK;
}

/* The current case's cell of variable index, or NULL with *err set. */
static cell *current_cell(unsigned int index, int *err)
{
    if ((*err = cursor_check(0)) != E_OK)
        return NULL;
    if (cur.pos < 0 || cur.pos >= S.active->ncases) {
        *err = E_NO_CASE;
        return NULL;
    }
    if (index >= (unsigned int)S.active->nvars) {
        *err = E_VAR_INDEX;
        return NULL;
    }
    return &S.active->cases[cur.pos][index];
}

/* isMissing is 2 for system-missing, 1 for a user-missing value, else 0. */
EXPORT int GetNumericValue(unsigned int index, double *result, int *isMissing)
{
    int err;
    cell *c = current_cell(index, &err);
    if (!c)
        return err;
    variable *v = &S.active->vars[index];
    double x = c->num;
    *result = x;
    *isMissing = 0;
    if (x == SYSMIS)
        *isMissing = 2;
    else if (v->miss_format < 0 && x >= v->nmiss[0] && x <= v->nmiss[1])
        *isMissing = 1;
    else if (v->miss_format == -3 && x == v->nmiss[2])
        *isMissing = 1;
    for (int i = 0; i < v->miss_format; i++)
        if (x == v->nmiss[i])
            *isMissing = 1;
    return E_OK;
}

/* Copies the value into the caller's buffer, padded with blanks to bufferLength bytes. */
EXPORT int GetStringValue(unsigned int index, char *result, int bufferLength, int *isMissing)
{
    int err;
    cell *c = current_cell(index, &err);
    if (!c)
        return err;
    variable *v = &S.active->vars[index];
    int len = (int)strlen(c->str);
    memset(result, ' ', bufferLength);
    memcpy(result, c->str, len < bufferLength ? len : bufferLength);
    *isMissing = 0;
    for (int i = 0; i < v->miss_format; i++)
        if (strcmp(c->str, v->cmiss[i]) == 0)
            *isMissing = 1;
    return E_OK;
}

/* ---- write cursor: new variables ---- */

EXPORT int AllocNewVarsBuffer(unsigned int size)
{
    return cursor_check('W');
}

static int define_var(const char *name, int type)
{
    int rc = cursor_check('W');
    if (rc)
        return rc;
    if (type < 0)
        return E_VAR_TYPE;
    if (ds_var(S.active, name))
        return E_NAME_IN_USE;
    dataset tmp = {.nvars = cur.nnew, .vars = cur.newvars};
    rc = ds_insert_var(&tmp, cur.nnew, name, type);
    cur.nnew = tmp.nvars;
    cur.newvars = tmp.vars;
    return rc;
}

EXPORT int SetOneVarNameAndType(const char *varName, int varType)
{
    return define_var(varName, varType);
}

EXPORT int SetVarNameAndType(const char **varName, const int *varType, unsigned int numOfVar)
{
    for (unsigned int i = 0; i < numOfVar; i++) {
        int rc = define_var(varName[i], varType[i]);
        if (rc)
            return rc;
    }
    return E_OK;
}

/* A variable defined through the write cursor and not yet committed, or NULL with *err set. */
static variable *new_var(const char *name, int *err)
{
    if ((*err = cursor_check('W')) != E_OK)
        return NULL;
    dataset tmp = {.nvars = cur.nnew, .vars = cur.newvars};
    variable *v = ds_var(&tmp, name);
    *err = v ? E_OK : E_VAR_NAME;
    return v;
}

EXPORT int SetVarLabel(const char *varName, const char *label)
{
    int err;
    variable *v = new_var(varName, &err);
    if (v) {
        free(v->label);
        v->label = xstrdup(label);
    }
    return err;
}

EXPORT int SetVarNValueLabel(const char *varName, double value, const char *label)
{
    int err;
    variable *v = new_var(varName, &err);
    if (v && v->type)
        return E_STRING_VAR_VALUE;
    if (v)
        label_put(v, value, NULL, label);
    return err;
}

EXPORT int SetVarCValueLabel(const char *varName, const char *value, const char *label)
{
    int err;
    variable *v = new_var(varName, &err);
    if (v && !v->type)
        return E_NUMERIC_VAR_VALUE;
    if (v)
        label_put(v, 0, value, label);
    return err;
}

EXPORT int SetVarNMissingValues(const char *varName, int format, double v1, double v2, double v3)
{
    int err;
    variable *v = new_var(varName, &err);
    if (v && v->type)
        return E_STRING_VAR_VALUE;
    if (v) {
        v->miss_format = format;
        v->nmiss[0] = v1;
        v->nmiss[1] = v2;
        v->nmiss[2] = v3;
    }
    return err;
}

EXPORT int SetVarCMissingValues(const char *varName, int format, const char *v1, const char *v2,
                                const char *v3)
{
    int err;
    variable *v = new_var(varName, &err);
    if (v && !v->type)
        return E_NUMERIC_VAR_VALUE;
    if (v && (format < 0 || format > 3))
        return E_STRING_VAR_VALUE;
    if (v) {
        const char *in[3] = {v1, v2, v3};
        v->miss_format = format;
        for (int i = 0; i < 3; i++) {
            free(v->cmiss[i]);
            v->cmiss[i] = i < format ? xstrdup(in[i]) : NULL;
        }
    }
    return err;
}

EXPORT int SetVarMeasureLevel(const char *varName, int measureLevel)
{
    int err;
    variable *v = new_var(varName, &err);
    if (v && (measureLevel < 2 || measureLevel > 4))
        return E_MEASURE;
    if (v)
        v->measure = measureLevel;
    return err;
}

EXPORT int SetVarAlignment(const char *varName, int alignment)
{
    int err;
    variable *v = new_var(varName, &err);
    if (v && (alignment < 0 || alignment > 2))
        return E_ALIGN;
    if (v)
        v->align = alignment;
    return err;
}

EXPORT int SetVarFormat(const char *varName, int type, int width, int dec)
{
    int err;
    variable *v = new_var(varName, &err);
    if (v) {
        v->fmt_type = type;
        v->fmt_width = width;
        v->fmt_dec = dec;
    }
    return err;
}

/* Sets value number index of the attribute; an index past the end appends the value. */
EXPORT int SetVarAttributes(const char *varName, const char *attrName, const char *value, int index)
{
    int err;
    variable *v = new_var(varName, &err);
    if (v)
        attr_set(&v->attrs, attrName, index, value);
    return err;
}

/* Adds the new variables to the active dataset, system-missing or blank in every case. */
EXPORT int CommitHeader(void)
{
    int rc = cursor_check('W');
    if (rc)
        return rc;
    dataset *ds = S.active;
    for (int i = 0; i < cur.nnew; i++) {
        variable *v = &cur.newvars[i];
        if ((rc = ds_insert_var(ds, ds->nvars, v->name, v->type)) != E_OK)
            return rc;
        variable *d = &ds->vars[ds->nvars - 1];
        free(d->name);
        free(d->label);
        *d = *v;
    }
    free(cur.newvars);
    cur.newvars = NULL;
    cur.nnew = 0;
    return E_OK;
}

/* ---- write and append cursors: values ---- */

/* The value slot of varName for the current case (write) or the new case (append), marked as
   set. A value of the other type than the variable's (string or not) is refused, 56 or 57. */
static cell *row_cell(const char *varName, int string, int *err, const variable **var)
{
    if ((*err = cursor_check(0)) != E_OK)
        return NULL;
    if (cur.access == 'R') {
        *err = E_CURSOR_ACCESS;
        return NULL;
    }
    int i = ds_var_index(S.active, varName);
    if (i < 0) {
        *err = E_VAR_NAME;
        return NULL;
    }
    if (!S.active->vars[i].type != !string) {
        *err = string ? E_NUMERIC_VAR_VALUE : E_STRING_VAR_VALUE;
        return NULL;
    }
    if (cur.nrow < S.active->nvars) {
        cur.row = realloc(cur.row, sizeof(cell) * S.active->nvars);
        cur.row_set = realloc(cur.row_set, S.active->nvars);
        for (int j = cur.nrow; j < S.active->nvars; j++) {
            cur.row[j].str = NULL;
            cur.row_set[j] = 0;
        }
        cur.nrow = S.active->nvars;
    }
    cur.row_set[i] = 1;
    *var = &S.active->vars[i];
    return &cur.row[i];
}

EXPORT int SetValueNumeric(const char *varName, double value)
{
    int err;
    const variable *v;
    cell *c = row_cell(varName, 0, &err, &v);
    if (c)
        c->num = value;
    return err;
}

EXPORT int SetValueChar(const char *varName, const char *value, int length)
{
    int err;
    const variable *v;
    cell *c = row_cell(varName, 1, &err, &v);
    if (c) {
        free(c->str);
        c->str = xstrndup(value, length < v->type ? length : v->type);
    }
    return err;
}

/* Copies the values set into case row. */
static void row_commit(int row)
{
    for (int i = 0; i < cur.nrow; i++)
        if (cur.row_set[i]) {
            S.active->cases[row][i].num = cur.row[i].num;
            if (S.active->vars[i].type)
                cell_set_str(&S.active->cases[row][i], &S.active->vars[i], cur.row[i].str);
        }
    row_clear();
}

EXPORT int CommitCaseRecord(void)
{
    int rc = cursor_check('W');
    if (rc)
        return rc;
    if (cur.pos < 0 || cur.pos >= S.active->ncases)
        return E_NO_CASE;
    row_commit(cur.pos);
    return E_OK;
}

EXPORT int CommitNewCase(void)
{
    int rc = cursor_check('A');
    if (rc)
        return rc;
    ds_insert_case(S.active, S.active->ncases);
    row_commit(S.active->ncases - 1);
    return E_OK;
}

/* Ends the appending: values set after the last CommitCase are dropped. */
EXPORT int EndChanges(void)
{
    int rc = cursor_check('A');
    row_clear();
    return rc;
}

void core_reset(void)
{
    xfree_str(&queued);
    row_clear();
    newvars_clear();
    cur.access = 0;
}
