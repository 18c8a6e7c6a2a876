/*
 * Plain stand-in for the native backend engine (see fensara.h): datasets in a data step.
 */
#include <stdlib.h>
#include <string.h>
#include "fensara.h"

/* ---- the data step and its datasets ---- */

static int started;           /* between StartDataStep and EndDataStep */
static int nopen;             /* the datasets opened in the step by CreateDataset */
static dataset **opened;

static int open_index(const dataset *ds)
{
    for (int i = 0; i < nopen; i++)
        if (opened[i] == ds)
            return i;
    return -1;
}

static void step_open(dataset *ds)
{
    if (open_index(ds) >= 0)
        return;
    opened = realloc(opened, sizeof(dataset *) * (nopen + 1));
    opened[nopen++] = ds;
}

static void step_close(dataset *ds)
{
    int i = open_index(ds);
    if (i < 0)
        return;
    memmove(&opened[i], &opened[i + 1], sizeof(dataset *) * (nopen - i - 1));
    nopen--;
}

void datastep_reset(void)
{
    free(opened);
    opened = NULL;
    nopen = 0;
    started = 0;
}

static int step_check(void)
{
    if (!S.running)
        return E_NOT_RUNNING;
    return started ? E_OK : E_NO_DATASTEP;
}

/* A dataset opened in the step ("*" is the active one), or NULL with *err set. */
static dataset *step_ds(const char *name, int *err)
{
    if ((*err = step_check()) != E_OK)
        return NULL;
    dataset *ds = ds_find(name);
    if (!ds || open_index(ds) < 0) {
        *err = E_NO_DATASET;
        return NULL;
    }
    return ds;
}

/* Variable index of a dataset opened in the step, or NULL with *err set. */
static variable *step_var(const char *name, int index, int *err)
{
    dataset *ds = step_ds(name, err);
    if (ds && (index < 0 || index >= ds->nvars)) {
        *err = E_VAR_INDEX;
        return NULL;
    }
    return ds ? &ds->vars[index] : NULL;
}

/* A variable of the step that is numeric (string 0) or a string (string 1), or NULL with *err set;
   a variable of the other type gives the level of its own type. */
static variable *typed_var(const char *name, int index, int string, int *err)
{
    variable *v = step_var(name, index, err);
    if (v && (v->type != 0) != string) {
        *err = string ? E_NUMERIC_VAR_VALUE : E_STRING_VAR_VALUE;
        return NULL;
    }
    return v;
}

/* Runs call, one of part 1's readers of the active dataset (core.c), on the step's dataset name:
   that dataset takes the active one's place for the length of the call. */
#define IN_DS(name, err, call) do { \
        dataset *keep_ = S.active, *ds_ = step_ds(name, err); \
        if (ds_) { \
            S.active = ds_; \
            call; \
            S.active = keep_; \
        } \
    } while (0)

static void set_active(dataset *ds)
{
    if (S.active != ds) {
        /* the split and weight variables belong to the dataset that was active */
        sl_clear(&S.split);
        xfree_str(&S.weight);
    }
    S.active = ds;
}

/* A step can't start while a procedure or a case cursor works on the active dataset. */
EXPORT int StartDataStep(void)
{
    int cursor;
    if (!S.running)
        return E_NOT_RUNNING;
    if (S.procedure)
        return E_PROCEDURE_ACTIVE;
    HasCursor(&cursor);
    if (cursor)
        return E_CURSOR_OPEN;
    started = 1;
    return E_OK;
}

/* The datasets of the step stay in the session. */
EXPORT int EndDataStep(void)
{
    int rc = step_check();
    datastep_reset();
    return rc;
}

/* Opens name in the step: a new empty dataset when isEmpty, else an existing one. "*" is the
   active dataset; a new "*" is a new empty dataset, under a new name, made the active one. */
EXPORT int CreateDataset(const char *name, int isEmpty)
{
    int rc = step_check();
    if (rc)
        return rc;
    if (!name || !*name)
        return E_BLANK_NAME;
    dataset *ds = ds_find(name);
    if (isEmpty && strcmp(name, "*") == 0) {
        char buf[32];
        ds_new_name(buf, sizeof buf);
        set_active(ds = ds_create(buf));
    } else if (isEmpty) {
        if (ds)
            return E_NAME_IN_USE;
        ds = ds_create(name);
    } else if (!ds) {
        return E_NO_DATASET;
    }
    step_open(ds);
    return E_OK;
}

EXPORT int SetDatasetName(const char *oldName, const char *newName)
{
    int err;
    dataset *ds = step_ds(oldName, &err);
    if (!ds)
        return err;
    if (!newName || !*newName)
        return E_BLANK_NAME;
    dataset *other = ds_find(newName);
    if (strcmp(newName, "*") == 0 || (other && other != ds))
        return E_NAME_IN_USE;
    free(ds->name);
    ds->name = xstrdup(newName);
    return E_OK;
}

/* The caller's buffer holds 16 bytes. */
EXPORT int GetNewDatasetName(char *name)
{
    if (!S.running)
        return E_NOT_RUNNING;
    ds_new_name(name, 16);
    return E_OK;
}

EXPORT const char *GetActive(int *err)
{
    *err = S.running ? E_OK : E_NOT_RUNNING;
    return S.running ? S.active->name : NULL;
}

EXPORT int SetActive(const char *name)
{
    int err;
    dataset *ds = step_ds(name, &err);
    if (ds)
        set_active(ds);
    return err;
}

/* Copies src into a new dataset dst. A copy to "*" takes the active dataset's place and name. */
EXPORT int CopyDataset(const char *src, const char *dst)
{
    int err;
    dataset *from = step_ds(src, &err);
    if (!from)
        return err;
    if (!dst || !*dst)
        return E_BLANK_NAME;
    if (strcmp(dst, "*") != 0) {
        if (ds_find(dst))
            return E_NAME_IN_USE;
        ds_copy(from, dst);
        return E_OK;
    }
    dataset *old = S.active;
    if (from == old)
        return E_OK;
    dataset *copy = ds_copy(from, old->name);
    if (open_index(old) >= 0) {
        step_close(old);
        step_open(copy);
    }
    ds_free(old);
    set_active(copy);
    return E_OK;
}

/* The names of n datasets in a malloc'd array of malloc'd strings. */
static void give_names(dataset *const *list, int n, char ***names, int *len)
{
    *names = malloc(sizeof(char *) * (n + 1));
    for (int i = 0; i < n; i++)
        (*names)[i] = xstrdup(list[i]->name);
    *len = n;
}

/* Every dataset of the session, in the order they were made. */
EXPORT int GetFensaraDatasets(char ***names, int *len)
{
    if (!S.running)
        return E_NOT_RUNNING;
    int n = 0;
    for (dataset *d = S.datasets; d; d = d->next)
        n++;
    dataset **all = malloc(sizeof(dataset *) * (n + 1));
    int i = n;
    for (dataset *d = S.datasets; d; d = d->next)
        all[--i] = d;
    give_names(all, n, names, len);
    free(all);
    return E_OK;
}

EXPORT int GetDatastepDatasets(char ***names, int *len)
{
    int rc = step_check();
    if (!rc)
        give_names(opened, nopen, names, len);
    return rc;
}

/* Closes the dataset in the step; one that isn't the active dataset leaves the session too. */
EXPORT int CloseDataset(const char *name)
{
    int err;
    dataset *ds = step_ds(name, &err);
    if (!ds)
        return err;
    step_close(ds);
    if (ds != S.active)
        ds_free(ds);
    return E_OK;
}

/* Each frees what the array holds and the array itself. */
EXPORT int FreeStringArray(char **array, int length)
{
    for (int i = 0; array && i < length; i++)
        free(array[i]);
    free(array);
    return E_OK;
}

EXPORT int FreeDoubleArray(double *array, int length)
{
    free(array);
    return E_OK;
}

EXPORT void FreeString(char *s)
{
    free(s);
}

/* ---- variables ---- */

EXPORT int InsertVariable(const char *name, int index, const char *varName, int varType)
{
    int err;
    dataset *ds = step_ds(name, &err);
    if (!ds)
        return err;
    return varType < 0 ? E_VAR_TYPE : ds_insert_var(ds, index, varName, varType);
}

EXPORT int DeleteVariable(const char *name, int index)
{
    int err;
    dataset *ds = step_ds(name, &err);
    return ds ? ds_delete_var(ds, index) : err;
}

EXPORT unsigned int GetVarCountInDS(const char *name, int *err)
{
    dataset *ds = step_ds(name, err);
    return ds ? ds->nvars : 0;
}

EXPORT const char *GetVarNameInDS(const char *name, int index, int *err)
{
    variable *v = step_var(name, index, err);
    return v ? v->name : NULL;
}

EXPORT int SetVarNameInDS(const char *name, int index, const char *varName)
{
    int err;
    variable *v = step_var(name, index, &err);
    if (!v)
        return err;
    int other = ds_var_index(ds_find(name), varName);
    if (other >= 0 && other != index)
        return E_NAME_IN_USE;
    free(v->name);
    v->name = xstrdup(varName);
    return E_OK;
}

EXPORT const char *GetVarLabelInDS(const char *name, int index, int *err)
{
    variable *v = step_var(name, index, err);
    return v ? v->label : NULL;
}

EXPORT int SetVarLabelInDS(const char *name, int index, const char *label)
{
    int err;
    variable *v = step_var(name, index, &err);
    if (v) {
        free(v->label);
        v->label = xstrdup(label);
    }
    return err;
}

EXPORT int GetVarTypeInDS(const char *name, int index, int *err)
{
    variable *v = step_var(name, index, err);
    return v ? v->type : 0;
}

static void clear_labels(variable *v)
{
    for (int i = 0; i < v->nlabels; i++) {
        free(v->labels[i].str);
        free(v->labels[i].label);
    }
    free(v->labels);
    v->labels = NULL;
    v->nlabels = 0;
}

static void clear_missing(variable *v)
{
    v->miss_format = 0;
    for (int i = 0; i < 3; i++)
        xfree_str(&v->cmiss[i]);
}

/* Between numeric and string the values, value labels and missing values go and the format
   follows the type; a new string width cuts the values. */
EXPORT int SetVarTypeInDS(const char *name, int index, int type)
{
    int err;
    variable *v = step_var(name, index, &err);
    if (!v)
        return err;
    if (type < 0)
        return E_VAR_TYPE;
    int kind = !v->type != !type;   /* numeric to string or back */
    if (kind) {
        clear_labels(v);
        clear_missing(v);
        v->fmt_type = type ? 1 : 5;
        v->fmt_dec = type ? 0 : 2;
        v->fmt_width = type ? type : 8;
        if (type && v->measure == 4)
            v->measure = 2;
    } else if (type && v->fmt_type == 1) {
        v->fmt_width = type;
    }
    v->type = type;
    dataset *ds = ds_find(name);
    for (int r = 0; r < ds->ncases; r++) {
        cell *c = &ds->cases[r][index];
        char *s = type ? xstrndup(kind ? "" : c->str, type) : NULL;
        free(c->str);
        c->str = s;
        if (kind)
            c->num = SYSMIS;
    }
    return E_OK;
}

/* As text, such as F8.2 or A10. */
EXPORT const char *GetVarFormatInDS(const char *name, int index, int *err)
{
    const char *format = NULL;
    IN_DS(name, err, format = GetVariableFormat(index, err));
    return format;
}

/* A known FIELD_Type code; A and AHEX (1 and 2) are the string formats. */
EXPORT int SetVarFormatInDS(const char *name, int index, int type, int width, int dec)
{
    int err;
    variable *v = step_var(name, index, &err);
    if (!v)
        return err;
    if (type < 1 || type > 53 || type == 13 || type == 14 || type == 18 || type == 19
        || (v->type != 0) == (type > 2))
        return E_FORMAT_TYPE;
    v->fmt_type = type;
    v->fmt_width = width;
    v->fmt_dec = dec;
    return E_OK;
}

EXPORT int GetVarAlignmentInDS(const char *name, int index, int *err)
{
    variable *v = step_var(name, index, err);
    return v ? v->align : 0;
}

EXPORT int SetVarAlignmentInDS(const char *name, int index, int alignment)
{
    int err;
    variable *v = step_var(name, index, &err);
    if (v && (alignment < 0 || alignment > 2))
        return E_ALIGN;
    if (v)
        v->align = alignment;
    return err;
}

static const char *const MEASURES[] = {"", "UNKNOWN", "NOMINAL", "ORDINAL", "SCALE"};

EXPORT const char *GetVarMeasurementLevelInDS(const char *name, int index, int *err)
{
    variable *v = step_var(name, index, err);
    if (!v)
        return NULL;
    return MEASURES[v->measure >= 1 && v->measure <= 4 ? v->measure : 1];
}

/* NOMINAL, ORDINAL or SCALE. */
EXPORT int SetVarMeasurementLevelInDS(const char *name, int index, const char *level)
{
    int err;
    variable *v = step_var(name, index, &err);
    if (!v)
        return err;
    for (int m = 2; m <= 4; m++)
        if (level && strcmp(level, MEASURES[m]) == 0) {
            v->measure = m;
            return E_OK;
        }
    return E_MEASURE;
}

EXPORT int GetVarColumnWidthInDS(const char *name, int index, int *err)
{
    variable *v = step_var(name, index, err);
    return v ? v->column_width : 0;
}

EXPORT int SetVarColumnWidthInDS(const char *name, int index, int width)
{
    int err;
    variable *v = step_var(name, index, &err);
    if (v)
        v->column_width = width;
    return err;
}

/* ---- missing values ---- */

EXPORT int GetVarNMissingValuesInDS(const char *name, int index, int *format, double *v1,
                                    double *v2, double *v3)
{
    int err;
    IN_DS(name, &err, err = GetVarNMissingValues(index, format, v1, v2, v3));
    return err;
}

/* Each value goes into a buffer of 9 bytes that the caller zeroed. */
EXPORT int GetVarCMissingValuesInDS(const char *name, int index, int *format, char *v1, char *v2,
                                    char *v3)
{
    int err;
    IN_DS(name, &err, err = GetVarCMissingValues(index, format, v1, v2, v3));
    return err;
}

/* Format 0 to 3 discrete values, -2 a range, -3 a range and a value. */
EXPORT int SetVarNMissingValuesInDS(const char *name, int index, int format, double v1, double v2,
                                    double v3)
{
    int err;
    variable *v = typed_var(name, index, 0, &err);
    if (!v)
        return err;
    if (format < -3 || format == -1 || format > 3)
        return E_NUMERIC_VAR_VALUE;
    v->miss_format = format;
    v->nmiss[0] = v1;
    v->nmiss[1] = v2;
    v->nmiss[2] = v3;
    return E_OK;
}

/* Up to 3 discrete values, each cut to the 8 bytes the readers' buffers hold. */
EXPORT int SetVarCMissingValuesInDS(const char *name, int index, int format, const char *v1,
                                    const char *v2, const char *v3)
{
    int err;
    variable *v = typed_var(name, index, 1, &err);
    if (!v)
        return err;
    if (format < 0 || format > 3)
        return E_STRING_VAR_VALUE;
    const char *in[3] = {v1, v2, v3};
    clear_missing(v);
    v->miss_format = format;
    for (int i = 0; i < format; i++)
        v->cmiss[i] = xstrndup(in[i], 8);
    return E_OK;
}

/* ---- attributes ---- */

EXPORT int GetVarAttributesNameInDS(const char *name, int index, char ***names, int *n)
{
    int err;
    IN_DS(name, &err, err = GetVarAttributeNames(index, names, n));
    return err;
}

EXPORT int GetVarAttributesInDS(const char *name, int index, const char *attrName,
                                char ***values, int *n)
{
    int err;
    IN_DS(name, &err, err = GetVarAttributes(index, attrName, values, n));
    return err;
}

EXPORT int SetVarAttributesInDS(const char *name, int index, const char *attrName,
                                const char *const *values, int n)
{
    int err;
    variable *v = step_var(name, index, &err);
    if (v)
        attr_put(&v->attrs, attrName, values, n);
    return err;
}

EXPORT int DelVarAttributesInDS(const char *name, int index, const char *attrName)
{
    int err;
    variable *v = step_var(name, index, &err);
    return v ? attr_del(&v->attrs, attrName) : err;
}

EXPORT int GetDataFileAttributeNamesInDS(const char *name, char ***names, int *n)
{
    int err;
    IN_DS(name, &err, err = GetDataFileAttributeNames(names, n));
    return err;
}

EXPORT int GetDataFileAttributesInDS(const char *name, const char *attrName, char ***values,
                                     int *n)
{
    int err;
    IN_DS(name, &err, err = GetDataFileAttributes(attrName, values, n));
    return err;
}

EXPORT int SetDataFileAttributesInDS(const char *name, const char *attrName,
                                     const char *const *values, int n)
{
    int err;
    dataset *ds = step_ds(name, &err);
    if (ds)
        attr_put(&ds->attrs, attrName, values, n);
    return err;
}

EXPORT int DelDataFileAttributesInDS(const char *name, const char *attrName)
{
    int err;
    dataset *ds = step_ds(name, &err);
    return ds ? attr_del(&ds->attrs, attrName) : err;
}

/* ---- value labels ---- */

/* Values in a malloc'd array of doubles, labels in one of malloc'd strings. */
EXPORT int GetVarNValueLabelInDS(const char *name, int index, double **values, char ***labels,
                                 int *n)
{
    int err;
    IN_DS(name, &err, err = GetNValueLabels(index, values, labels, n));
    return err;
}

EXPORT int GetVarCValueLabelInDS(const char *name, int index, char ***values, char ***labels,
                                 int *n)
{
    int err;
    IN_DS(name, &err, err = GetCValueLabels(index, values, labels, n));
    return err;
}

/* Removing a value that has no label leaves the labels as they are. */
static void label_del(variable *v, double num, const char *str)
{
    int i = label_index(v, num, str);
    if (i < 0)
        return;
    free(v->labels[i].str);
    free(v->labels[i].label);
    memmove(&v->labels[i], &v->labels[i + 1], sizeof(value_label) * (v->nlabels - i - 1));
    v->nlabels--;
}

EXPORT int SetVarNValueLabelInDS(const char *name, int index, double value, const char *label)
{
    int err;
    variable *v = typed_var(name, index, 0, &err);
    if (v)
        label_put(v, value, NULL, label);
    return err;
}

EXPORT int SetVarCValueLabelInDS(const char *name, int index, const char *value, const char *label)
{
    int err;
    variable *v = typed_var(name, index, 1, &err);
    if (v)
        label_put(v, 0, value ? value : "", label);
    return err;
}

EXPORT int DelVarValueLabelInDS(const char *name, int index)
{
    int err;
    variable *v = step_var(name, index, &err);
    if (v)
        clear_labels(v);
    return err;
}

EXPORT int DelVarNValueLabelInDS(const char *name, int index, double value)
{
    int err;
    variable *v = typed_var(name, index, 0, &err);
    if (v)
        label_del(v, value, NULL);
    return err;
}

EXPORT int DelVarCValueLabelInDS(const char *name, int index, const char *value)
{
    int err;
    variable *v = typed_var(name, index, 1, &err);
    if (v)
        label_del(v, 0, value ? value : "");
    return err;
}

/* ---- cases ---- */

EXPORT int InsertCase(const char *name, int row)
{
    int err;
    dataset *ds = step_ds(name, &err);
    return ds ? ds_insert_case(ds, row) : err;
}

EXPORT int DeleteCase(const char *name, int row)
{
    int err;
    dataset *ds = step_ds(name, &err);
    return ds ? ds_delete_case(ds, row) : err;
}

EXPORT int GetCaseCountInDS(const char *name, int *err)
{
    dataset *ds = step_ds(name, err);
    return ds ? ds->ncases : 0;
}

/* The cell of variable col in case row, or NULL with *err set; *var is its variable. */
static cell *step_cell(const char *name, int row, int col, int string, variable **var, int *err)
{
    *var = typed_var(name, col, string, err);
    if (!*var)
        return NULL;
    dataset *ds = ds_find(name);
    if (row < 0 || row >= ds->ncases) {
        *err = E_CASE_INDEX;
        return NULL;
    }
    return &ds->cases[row][col];
}

/* isMissing is 2 for system-missing, else 0. */
EXPORT double GetNCellValue(const char *name, int row, int col, int *isMissing, int *err)
{
    variable *v;
    cell *c = step_cell(name, row, col, 0, &v, err);
    *isMissing = c && c->num == SYSMIS ? 2 : 0;
    return c ? c->num : SYSMIS;
}

EXPORT const char *GetCCellValue(const char *name, int row, int col, int *isMissing, int *err)
{
    variable *v;
    cell *c = step_cell(name, row, col, 1, &v, err);
    *isMissing = 0;
    return c ? c->str : NULL;
}

EXPORT int SetNCellValue(const char *name, int row, int col, double value)
{
    int err;
    variable *v;
    cell *c = step_cell(name, row, col, 0, &v, &err);
    if (c)
        c->num = value;
    return err;
}

EXPORT int SetCCellValue(const char *name, int row, int col, const char *value)
{
    int err;
    variable *v;
    cell *c = step_cell(name, row, col, 1, &v, &err);
    if (c)
        cell_set_str(c, v, value);
    return err;
}

/* ---- multiple response sets ---- */

EXPORT strlist *GetMultiResponseSetNamesInDS(const char *name, int *err)
{
    strlist *names = NULL;
    IN_DS(name, err, names = GetMultiResponseSetNames(err));
    return names;
}

/* Label and counted value are malloc'd (the caller frees them with FreeString). */
EXPORT void GetMultiResponseSetInDS(const char *name, const char *setName, char **label, int *code,
                                    char **counted, int *type, strlist **vars, int *err)
{
    IN_DS(name, err, GetMultiResponseSet(setName, label, code, counted, type, vars, err));
}

static int mrset_index(const dataset *ds, const char *name)
{
    for (int i = 0; i < ds->nsets; i++)
        if (name && strcmp(ds->sets[i].name, name) == 0)
            return i;
    return -1;
}

static void mrset_free(mrset *m)
{
    free(m->name);
    free(m->label);
    free(m->counted);
    sl_clear(&m->vars);
}

/* A valid set has a name, code 1 (categories) or 2 (dichotomies, with a counted value) and two
   or more variables of ds, all numeric or all strings; *type is 0 or the widest string. */
static int mrset_check(dataset *ds, const char *name, int code, const char *counted,
                       const char *const *vars, int n, int *type)
{
    if (!name || !*name || n < 2 || (code != 1 && code != 2) || (code == 2 && !(counted && *counted)))
        return E_MRSET;
    variable *first = ds_var(ds, vars[0]);
    *type = 0;
    for (int i = 0; i < n; i++) {
        variable *v = ds_var(ds, vars[i]);
        if (!v)
            return E_VAR_NAME;
        if (!v->type != !first->type)
            return E_MRSET;
        if (v->type > *type)
            *type = v->type;
    }
    return E_OK;
}

/* Adds the set, or replaces the one of that name. */
EXPORT void SetMultiResponseSetInDS(const char *name, const char *setName, const char *label,
                                    int code, const char *counted, const char *const *vars, int n,
                                    int *err)
{
    int type;
    dataset *ds = step_ds(name, err);
    if (!ds || (*err = mrset_check(ds, setName, code, counted, vars, n, &type)) != E_OK)
        return;
    int i = mrset_index(ds, setName);
    if (i < 0) {
        ds->sets = realloc(ds->sets, sizeof(mrset) * (ds->nsets + 1));
        i = ds->nsets++;
    } else {
        mrset_free(&ds->sets[i]);
    }
    mrset *m = &ds->sets[i];
    memset(m, 0, sizeof *m);
    m->name = xstrdup(setName);
    m->label = xstrdup(label);
    m->code = code;
    m->counted = xstrdup(counted);
    m->type = type;
    for (int j = 0; j < n; j++)
        sl_add(&m->vars, vars[j]);
}

EXPORT int DelMultiResponseSetInDS(const char *name, const char *setName)
{
    int err;
    dataset *ds = step_ds(name, &err);
    if (!ds)
        return err;
    int i = mrset_index(ds, setName);
    if (i < 0)
        return E_NOT_FOUND;
    mrset_free(&ds->sets[i]);
    memmove(&ds->sets[i], &ds->sets[i + 1], sizeof(mrset) * (ds->nsets - i - 1));
    ds->nsets--;
    return E_OK;
}

/* ---- saving ---- */

/* Writes the dataset as plain text, never compressed: a line of the variable names, then a line
   for each case, with tabs between the values and "." for system-missing. */
EXPORT int SaveFileInDS(const char *name, const char *path, int compressed)
{
    int err;
    dataset *ds = step_ds(name, &err);
    if (!ds)
        return err;
    FILE *f = path ? fopen(path, "w") : NULL;
    if (!f)
        return E_FILE;
    for (int i = 0; i < ds->nvars; i++)
        fprintf(f, "%s%s", i ? "\t" : "", ds->vars[i].name);
    fputc('\n', f);
    for (int r = 0; r < ds->ncases; r++) {
        for (int i = 0; i < ds->nvars; i++) {
            cell *c = &ds->cases[r][i];
            fputs(i ? "\t" : "", f);
            if (ds->vars[i].type)
                fputs(c->str, f);
            else if (c->num == SYSMIS)
                fputs(".", f);
            else
                fprintf(f, "%.*f", ds->vars[i].fmt_dec, c->num);
        }
        fputc('\n', f);
    }
    fclose(f);
    return E_OK;
}
