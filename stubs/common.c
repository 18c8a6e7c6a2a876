/*
 * Plain stand-in for the native backend engine (see fensara.h): the session, the output, the
 * data model shared by every part, and the string list exports.
 */
#include <stdarg.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <float.h>
#include "fensara.h"

session S;
const double SYSMIS = -DBL_MAX;

/* ---- strings ---- */

char *xstrdup(const char *s)
{
    return strdup(s ? s : "");
}

char *xstrndup(const char *s, int n)
{
    return strndup(s ? s : "", n < 0 ? 0 : (size_t)n);
}

void xfree_str(char **s)
{
    free(*s);
    *s = NULL;
}

int streq_nocase(const char *a, const char *b)
{
    return a && b && strcasecmp(a, b) == 0;
}

/* ---- string lists ---- */

strlist *sl_new(void)
{
    return calloc(1, sizeof(strlist));
}

void sl_add(strlist *l, const char *s)
{
    l->items = realloc(l->items, sizeof(char *) * (l->n + 1));
    l->items[l->n++] = xstrdup(s);
}

void sl_clear(strlist *l)
{
    for (int i = 0; i < l->n; i++)
        free(l->items[i]);
    free(l->items);
    l->items = NULL;
    l->n = 0;
}

int sl_find(const strlist *l, const char *s)
{
    for (int i = 0; i < l->n; i++)
        if (strcmp(l->items[i], s) == 0)
            return i;
    return -1;
}

void sl_copy(strlist *dst, const strlist *src)
{
    sl_clear(dst);
    for (int i = 0; i < src->n; i++)
        sl_add(dst, src->items[i]);
}

EXPORT int GetStringListLength(strlist *l)
{
    return l ? l->n : 0;
}

EXPORT const char *GetStringFromList(strlist *l, int index)
{
    return (l && index >= 0 && index < l->n) ? l->items[index] : NULL;
}

EXPORT void RemoveStringList(strlist *l)
{
    if (l) {
        sl_clear(l);
        free(l);
    }
}

/* ---- attributes ---- */

attribute *attr_find(attrlist *l, const char *name)
{
    for (int i = 0; i < l->n; i++)
        if (strcmp(l->items[i].name, name) == 0)
            return &l->items[i];
    return NULL;
}

static attribute *attr_get(attrlist *l, const char *name)
{
    attribute *a = attr_find(l, name);
    if (a)
        return a;
    l->items = realloc(l->items, sizeof(attribute) * (l->n + 1));
    a = &l->items[l->n++];
    a->name = xstrdup(name);
    a->values.n = 0;
    a->values.items = NULL;
    return a;
}

void attr_set(attrlist *l, const char *name, int index, const char *value)
{
    attribute *a = attr_get(l, name);
    if (index >= 0 && index < a->values.n) {
        free(a->values.items[index]);
        a->values.items[index] = xstrdup(value);
    } else {
        sl_add(&a->values, value);
    }
}

void attr_put(attrlist *l, const char *name, const char *const *values, int n)
{
    attribute *a = attr_get(l, name);
    sl_clear(&a->values);
    for (int i = 0; i < n; i++)
        sl_add(&a->values, values[i]);
}

int attr_del(attrlist *l, const char *name)
{
    attribute *a = attr_find(l, name);
    if (!a)
        return E_NOT_FOUND;
    free(a->name);
    sl_clear(&a->values);
    int i = (int)(a - l->items);
    memmove(a, a + 1, sizeof(attribute) * (l->n - i - 1));
    l->n--;
    return E_OK;
}

void attr_clear(attrlist *l)
{
    while (l->n)
        attr_del(l, l->items[0].name);
    free(l->items);
    l->items = NULL;
}

void attr_copy(attrlist *dst, const attrlist *src)
{
    attr_clear(dst);
    for (int i = 0; i < src->n; i++)
        attr_put(dst, src->items[i].name, (const char *const *)src->items[i].values.items,
                 src->items[i].values.n);
}

/* ---- output ---- */

void out_printf(const char *fmt, ...)
{
    FILE *f = S.out ? S.out : stdout;
    va_list ap;
    va_start(ap, fmt);
    vfprintf(f, fmt, ap);
    va_end(ap);
    fflush(f);
}

/* ---- data model ---- */

dataset *ds_find(const char *name)
{
    if (name && strcmp(name, "*") == 0)
        return S.active;
    for (dataset *d = S.datasets; d; d = d->next)
        if (name && strcmp(d->name, name) == 0)
            return d;
    return NULL;
}

void ds_new_name(char *buf, int size)
{
    for (int i = 1;; i++) {
        snprintf(buf, size, "DataSet%d", i);
        if (!ds_find(buf))
            return;
    }
}

dataset *ds_create(const char *name)
{
    dataset *d = calloc(1, sizeof(dataset));
    d->name = xstrdup(name);
    d->next = S.datasets;
    S.datasets = d;
    return d;
}

static void var_clear(variable *v)
{
    free(v->name);
    free(v->label);
    for (int i = 0; i < 3; i++)
        free(v->cmiss[i]);
    for (int i = 0; i < v->nlabels; i++) {
        free(v->labels[i].str);
        free(v->labels[i].label);
    }
    free(v->labels);
    attr_clear(&v->attrs);
}

static void var_copy(variable *dst, const variable *src)
{
    *dst = *src;
    dst->name = xstrdup(src->name);
    dst->label = xstrdup(src->label);
    for (int i = 0; i < 3; i++)
        dst->cmiss[i] = src->cmiss[i] ? xstrdup(src->cmiss[i]) : NULL;
    dst->labels = malloc(sizeof(value_label) * (src->nlabels + 1));
    for (int i = 0; i < src->nlabels; i++) {
        dst->labels[i].num = src->labels[i].num;
        dst->labels[i].str = src->labels[i].str ? xstrdup(src->labels[i].str) : NULL;
        dst->labels[i].label = xstrdup(src->labels[i].label);
    }
    dst->attrs.n = 0;
    dst->attrs.items = NULL;
    attr_copy(&dst->attrs, &src->attrs);
}

static void mrset_clear(mrset *m)
{
    free(m->name);
    free(m->label);
    free(m->counted);
    sl_clear(&m->vars);
}

void ds_free(dataset *ds)
{
    for (dataset **p = &S.datasets; *p; p = &(*p)->next)
        if (*p == ds) {
            *p = ds->next;
            break;
        }
    if (S.active == ds)
        S.active = NULL;
    while (ds->ncases)
        ds_delete_case(ds, 0);
    free(ds->cases);
    for (int i = 0; i < ds->nvars; i++)
        var_clear(&ds->vars[i]);
    free(ds->vars);
    attr_clear(&ds->attrs);
    for (int i = 0; i < ds->nsets; i++)
        mrset_clear(&ds->sets[i]);
    free(ds->sets);
    free(ds->name);
    free(ds);
}

dataset *ds_copy(const dataset *src, const char *name)
{
    dataset *d = ds_create(name);
    d->nvars = src->nvars;
    d->vars = malloc(sizeof(variable) * (src->nvars + 1));
    for (int i = 0; i < src->nvars; i++)
        var_copy(&d->vars[i], &src->vars[i]);
    for (int r = 0; r < src->ncases; r++) {
        ds_insert_case(d, r);
        for (int c = 0; c < src->nvars; c++) {
            d->cases[r][c].num = src->cases[r][c].num;
            if (src->vars[c].type)
                cell_set_str(&d->cases[r][c], &d->vars[c], src->cases[r][c].str);
        }
    }
    attr_copy(&d->attrs, &src->attrs);
    d->sets = malloc(sizeof(mrset) * (src->nsets + 1));
    d->nsets = src->nsets;
    for (int i = 0; i < src->nsets; i++) {
        mrset *m = &d->sets[i];
        const mrset *s = &src->sets[i];
        *m = *s;
        m->name = xstrdup(s->name);
        m->label = xstrdup(s->label);
        m->counted = xstrdup(s->counted);
        m->vars.n = 0;
        m->vars.items = NULL;
        sl_copy(&m->vars, &s->vars);
    }
    return d;
}

int ds_var_index(const dataset *ds, const char *name)
{
    for (int i = 0; ds && name && i < ds->nvars; i++)
        if (strcmp(ds->vars[i].name, name) == 0)
            return i;
    return -1;
}

variable *ds_var(dataset *ds, const char *name)
{
    int i = ds_var_index(ds, name);
    return i < 0 ? NULL : &ds->vars[i];
}

int ds_insert_var(dataset *ds, int index, const char *name, int type)
{
    if (index < 0 || index > ds->nvars)
        return E_VAR_INDEX;
    if (ds_var_index(ds, name) >= 0)
        return E_NAME_IN_USE;
    ds->vars = realloc(ds->vars, sizeof(variable) * (ds->nvars + 1));
    memmove(&ds->vars[index + 1], &ds->vars[index], sizeof(variable) * (ds->nvars - index));
    variable *v = &ds->vars[index];
    memset(v, 0, sizeof(*v));
    v->name = xstrdup(name);
    v->label = xstrdup("");
    v->type = type;
    v->fmt_type = type ? 1 : 5;     /* A or F, the FIELD_Type codes */
    v->fmt_width = type ? type : 8;
    v->fmt_dec = type ? 0 : 2;
    v->measure = type ? 2 : 4;
    v->align = type ? 0 : 1;
    v->column_width = 8;
    for (int r = 0; r < ds->ncases; r++) {
        ds->cases[r] = realloc(ds->cases[r], sizeof(cell) * (ds->nvars + 1));
        memmove(&ds->cases[r][index + 1], &ds->cases[r][index], sizeof(cell) * (ds->nvars - index));
        ds->cases[r][index].num = SYSMIS;
        ds->cases[r][index].str = type ? xstrdup("") : NULL;
    }
    ds->nvars++;
    return E_OK;
}

int ds_delete_var(dataset *ds, int index)
{
    if (index < 0 || index >= ds->nvars)
        return E_VAR_INDEX;
    var_clear(&ds->vars[index]);
    memmove(&ds->vars[index], &ds->vars[index + 1], sizeof(variable) * (ds->nvars - index - 1));
    for (int r = 0; r < ds->ncases; r++) {
        free(ds->cases[r][index].str);
        memmove(&ds->cases[r][index], &ds->cases[r][index + 1], sizeof(cell) * (ds->nvars - index - 1));
    }
    ds->nvars--;
    return E_OK;
}

int ds_insert_case(dataset *ds, int row)
{
    if (row < 0 || row > ds->ncases)
        return E_CASE_INDEX;
    ds->cases = realloc(ds->cases, sizeof(cell *) * (ds->ncases + 1));
    memmove(&ds->cases[row + 1], &ds->cases[row], sizeof(cell *) * (ds->ncases - row));
    cell *c = malloc(sizeof(cell) * (ds->nvars + 1));
    for (int i = 0; i < ds->nvars; i++) {
        c[i].num = SYSMIS;
        c[i].str = ds->vars[i].type ? xstrdup("") : NULL;
    }
    ds->cases[row] = c;
    ds->ncases++;
    return E_OK;
}

int ds_delete_case(dataset *ds, int row)
{
    if (row < 0 || row >= ds->ncases)
        return E_CASE_INDEX;
    for (int i = 0; i < ds->nvars; i++)
        free(ds->cases[row][i].str);
    free(ds->cases[row]);
    memmove(&ds->cases[row], &ds->cases[row + 1], sizeof(cell *) * (ds->ncases - row - 1));
    ds->ncases--;
    return E_OK;
}

/* The label of value num (numeric variables) or str (string ones), or -1. */
int label_index(const variable *v, double num, const char *str)
{
    for (int i = 0; i < v->nlabels; i++)
        if (str ? strcmp(v->labels[i].str, str) == 0 : v->labels[i].num == num)
            return i;
    return -1;
}

void label_put(variable *v, double num, const char *str, const char *label)
{
    int i = label_index(v, num, str);
    if (i < 0) {
        v->labels = realloc(v->labels, sizeof(value_label) * (v->nlabels + 1));
        i = v->nlabels++;
        v->labels[i].num = num;
        v->labels[i].str = str ? xstrdup(str) : NULL;
        v->labels[i].label = NULL;
    }
    free(v->labels[i].label);
    v->labels[i].label = xstrdup(label);
}

void cell_set_str(cell *c, const variable *v, const char *s)
{
    free(c->str);
    c->str = xstrndup(s, v->type);
}

/* ---- session ---- */

static void session_clear(void)
{
    core_reset();
    datastep_reset();
    output_reset();
    while (S.datasets)
        ds_free(S.datasets);
    sl_clear(&S.split);
    xfree_str(&S.weight);
    xfree_str(&S.procedure);
    if (S.out && S.out != stdout)
        fclose(S.out);
    S.out = NULL;
}

EXPORT unsigned char IsBackendReady(void)
{
    return S.running ? 1 : 0;
}

EXPORT unsigned char IsXDriven(void)
{
    return S.xdrive ? 1 : 0;
}

EXPORT int SetXDriveMode(int mode)
{
    S.xdrive = mode;
    return E_OK;
}

EXPORT int IsUTF8mode(void)
{
    return S.utf8;
}

/* The command line may hold "-out FILE"; the rest of the line after it is the file name. */
EXPORT int StartFensara(const char *commandline)
{
    if (S.running)
        return 1010;
    session_clear();
    const char *p = commandline ? strstr(commandline, "-out ") : NULL;
    if (p) {
        p += 5;
        while (*p == ' ')
            p++;
        S.out = fopen(p, "w");
        if (!S.out)
            return E_COMMAND;
    }
    char name[32];
    ds_new_name(name, sizeof name);
    S.active = ds_create(name);
    S.running = 1;
    return E_OK;
}

EXPORT void StopFensara(void)
{
    session_clear();
    S.running = 0;
    S.xdrive = 0;
}
