/*
 * Plain stand-in for the native backend engine (see fensara.h): pivot tables, text blocks,
 * footnotes and the XML workspace.
 */
#define _GNU_SOURCE
#include <iconv.h>
#include <stdarg.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <libxml/tree.h>
#include <libxml/xmlsave.h>
#include <libxml/xpath.h>
#include "fensara.h"

/* The arguments that name a pivot table, and a dimension of it, in the pivot calls. */
#define TABLE_ARGS const char *outline, const char *title, const char *templ, int split
#define DIM_ARGS TABLE_ARGS, const char *dim, int place, int position, int hide_name, int hide_labels
#define TABLE outline, title, templ, split

#define NUMLEN 400                /* room for any double printed with %f */

/* A dimension of a pivot table; a table keeps its dimensions in place, then position order. */
typedef struct {
    char *name;
    int place;                    /* 0 row, 1 column, 2 layer */
    int position;                 /* from 1 within its place */
    char *category;               /* the current category's text, NULL until one is added */
} dimension;

/* A pivot table or a text block of the active procedure, written when the procedure ends. */
typedef struct item {
    int table;                    /* 1 pivot table, 0 text block */
    char *outline, *title, *templ;  /* a text block's name is its title */
    int split;
    int hide_title;
    char *caption;
    int min_width, max_width;     /* data column widths in points, 0 when not set */
    int ndims;
    dimension *dims;
    strlist keys, values;         /* the cells: their categories and their formatted value */
    strlist lines;                /* a text block's lines, or a table's footnotes */
    struct item *next;
} item;

static item *items;               /* in the order they were started */
static strlist notes;             /* the procedure's footnotes */

/*
 * The current format of numbers: a kind, numbered as the members of the controller's FormatSpec,
 * and for Mean (5), Variable (12), StdDev (13), Difference (14) and Sum (15) a variable, whose
 * decimals add to those of the kind.
 */
enum { SPEC_COUNT = 6, SPEC_PERCENT = 7 };
static const int spec_decimals[] = { 3, 3, 3, 3, 2, 1, 0, 1, 1, 3, 3, 2, 0, 1, 0, 0 };
static int spec = SPEC_COUNT;
static int spec_var = -1;

/* ---- pivot tables ---- */

static int same(const char *a, const char *b)
{
    return strcmp(a ? a : "", b ? b : "") == 0;
}

static item *item_new(int table, TABLE_ARGS)
{
    item *t = calloc(1, sizeof(item));
    t->table = table;
    t->outline = xstrdup(outline);
    t->title = xstrdup(title);
    t->templ = xstrdup(templ);
    t->split = split;
    item **p = &items;
    while (*p)
        p = &(*p)->next;
    *p = t;
    return t;
}

static void item_free(item *t)
{
    free(t->outline);
    free(t->title);
    free(t->templ);
    free(t->caption);
    for (int i = 0; i < t->ndims; i++) {
        free(t->dims[i].name);
        free(t->dims[i].category);
    }
    free(t->dims);
    sl_clear(&t->keys);
    sl_clear(&t->values);
    sl_clear(&t->lines);
    free(t);
}

static item *table_find(TABLE_ARGS)
{
    for (item *t = items; t; t = t->next)
        if (t->table && same(t->outline, outline) && same(t->title, title) && same(t->templ, templ)
            && !t->split == !split)
            return t;
    return NULL;
}

/* Finds the table and its dimension named by a pivot call. */
static int dim_find(TABLE_ARGS, const char *name, item **table, dimension **dim)
{
    item *t = *table = table_find(TABLE);
    if (!t)
        return E_NO_TABLE;
    for (int i = 0; i < t->ndims; i++)
        if (same(t->dims[i].name, name)) {
            *dim = &t->dims[i];
            return E_OK;
        }
    return E_NO_DIMENSION;
}

/* "Rows = a; Columns = b": the current category of each dimension; NULL if one has none. */
static char *categories_key(const dimension *dims, int n)
{
    char *key = NULL;
    size_t size;
    FILE *f = open_memstream(&key, &size);
    for (int i = 0; i < n; i++)
        fprintf(f, "%s%s = %s", i ? "; " : "", dims[i].name, dims[i].category ? dims[i].category : "");
    fclose(f);
    for (int i = 0; i < n; i++)
        if (!dims[i].category)
            xfree_str(&key);
    return key;
}

static void add_footnote(item *t, const char *anchor, const char *text)
{
    char *line;
    if (asprintf(&line, "Footnote (%s): %s", anchor, text ? text : "") < 0)
        return;
    sl_add(&t->lines, line);
    free(line);
}

/* A number in the current format. */
static const char *number_text(char *buf, double value)
{
    if (value == SYSMIS)
        return ".";
    int dec = spec_decimals[spec];
    if (S.active && spec_var >= 0 && spec_var < S.active->nvars)
        dec += S.active->vars[spec_var].fmt_dec;
    snprintf(buf, NUMLEN, "%.*f%s", dec, value, spec == SPEC_PERCENT ? "%" : "");
    return buf;
}

/* A variable's name (name set), or a value of it; NULL for an index out of range. */
static const char *var_text(char *buf, int index, int name, double d, const char *s)
{
    if (!S.active || index < 0 || index >= S.active->nvars)
        return NULL;
    variable *v = &S.active->vars[index];
    if (name)
        return v->name;
    if (s)
        return s;
    snprintf(buf, NUMLEN, "%.*f", v->fmt_dec, d);
    return buf;
}

EXPORT int StartPivotTable(TABLE_ARGS)
{
    if (!S.procedure)
        return E_NO_PROCEDURE;
    if (!table_find(TABLE))
        item_new(1, TABLE);
    return E_OK;
}

EXPORT int HidePivotTableTitle(TABLE_ARGS)
{
    item *t = table_find(TABLE);
    if (!t)
        return E_NO_TABLE;
    t->hide_title = 1;
    return E_OK;
}

EXPORT int PivotTableCaption(TABLE_ARGS, const char *caption)
{
    item *t = table_find(TABLE);
    if (!t)
        return E_NO_TABLE;
    free(t->caption);
    t->caption = xstrdup(caption);
    return E_OK;
}

static int column_width(TABLE_ARGS, int max, int points)
{
    item *t = table_find(TABLE);
    if (!t)
        return E_NO_TABLE;
    *(max ? &t->max_width : &t->min_width) = points;
    return E_OK;
}

EXPORT int MinDataColumnWidth(TABLE_ARGS, int nMinInPoints)
{
    return column_width(TABLE, 0, nMinInPoints);
}

EXPORT int MaxDataColumnWidth(TABLE_ARGS, int nMaxInPoints)
{
    return column_width(TABLE, 1, nMaxInPoints);
}

/* The new dimension moves those of its place at its position or after it one step back. */
EXPORT int AddDimension(DIM_ARGS)
{
    item *t;
    dimension *d;
    int rc = dim_find(TABLE, dim, &t, &d);
    if (rc != E_NO_DIMENSION)
        return rc ? rc : E_NAME_IN_USE;
    int at = 0;
    for (int i = 0; i < t->ndims; i++) {
        if (t->dims[i].place == place && t->dims[i].position >= position)
            t->dims[i].position++;
        if (t->dims[i].place < place || (t->dims[i].place == place && t->dims[i].position < position))
            at = i + 1;
    }
    t->dims = realloc(t->dims, sizeof(dimension) * (t->ndims + 1));
    memmove(&t->dims[at + 1], &t->dims[at], sizeof(dimension) * (t->ndims - at));
    t->dims[at] = (dimension){ xstrdup(dim), place, position, NULL };
    t->ndims++;
    return E_OK;
}

/*
 * Makes text the dimension's current category, or (cell set) the value of the table's cell at
 * the current categories of its dimensions. NULL text is a bad variable index.
 */
static int put_text(int cell, TABLE_ARGS, const char *name, const char *text)
{
    item *t;
    dimension *d;
    if (!text)
        return E_VAR_INDEX;
    int rc = dim_find(TABLE, name, &t, &d);
    if (rc)
        return rc;
    if (!cell) {
        free(d->category);
        d->category = xstrdup(text);
        return E_OK;
    }
    char *key = categories_key(t->dims, t->ndims);
    if (!key)
        return E_NO_CATEGORY;
    int i = sl_find(&t->keys, key);
    if (i < 0) {
        sl_add(&t->keys, key);
        sl_add(&t->values, text);
    } else {
        free(t->values.items[i]);
        t->values.items[i] = xstrdup(text);
    }
    free(key);
    return E_OK;
}

/*
 * The category export and the cell export of each kind of CellText, which take the same value:
 * Add/Set Number, String, VarName, VarValueDouble and VarValueString Category/Cell.
 */
#define CELLTEXT_EXPORTS(kind, text, ...)                 \
    EXPORT int Add##kind##Category(DIM_ARGS, __VA_ARGS__) \
    {                                                     \
        char buf[NUMLEN] __attribute__((unused));         \
        return put_text(0, TABLE, dim, text);             \
    }                                                     \
    EXPORT int Set##kind##Cell(DIM_ARGS, __VA_ARGS__)     \
    {                                                     \
        char buf[NUMLEN] __attribute__((unused));         \
        return put_text(1, TABLE, dim, text);             \
    }

CELLTEXT_EXPORTS(Number, number_text(buf, value), double value)
CELLTEXT_EXPORTS(String, value ? value : "", const char *value)
CELLTEXT_EXPORTS(VarName, var_text(buf, index, 1, 0, NULL), int index)
CELLTEXT_EXPORTS(VarValueDouble, var_text(buf, index, 0, d, NULL), int index, double d)
CELLTEXT_EXPORTS(VarValueString, var_text(buf, index, 0, 0, ch ? ch : ""), int index, const char *ch)

/* ---- format specs ---- */

static int set_spec(int kind, int var)
{
    if (!S.running)
        return E_NOT_RUNNING;
    if (var >= 0 && var >= S.active->nvars)
        return E_VAR_INDEX;
    spec = kind;
    spec_var = var;
    return E_OK;
}

static int set_var_spec(int kind, int varIndex)
{
    return varIndex < 0 ? E_VAR_INDEX : set_spec(kind, varIndex);
}

EXPORT int SetFormatSpecCoefficient(void) { return set_spec(0, -1); }
EXPORT int SetFormatSpecCoefficientSE(void) { return set_spec(1, -1); }
EXPORT int SetFormatSpecCoefficientVar(void) { return set_spec(2, -1); }
EXPORT int SetFormatSpecCorrelation(void) { return set_spec(3, -1); }
EXPORT int SetFormatSpecGeneralStat(void) { return set_spec(4, -1); }
EXPORT int SetFormatSpecMean(int varIndex) { return set_var_spec(5, varIndex); }
EXPORT int SetFormatSpecCount(void) { return set_spec(SPEC_COUNT, -1); }
EXPORT int SetFormatSpecPercent(void) { return set_spec(SPEC_PERCENT, -1); }
EXPORT int SetFormatSpecPercentNoSign(void) { return set_spec(8, -1); }
EXPORT int SetFormatSpecProportion(void) { return set_spec(9, -1); }
EXPORT int SetFormatSpecSignificance(void) { return set_spec(10, -1); }
EXPORT int SetFormatSpecResidual(void) { return set_spec(11, -1); }
EXPORT int SetFormatSpecVariable(int varIndex) { return set_var_spec(12, varIndex); }
EXPORT int SetFormatSpecStdDev(int varIndex) { return set_var_spec(13, varIndex); }
EXPORT int SetFormatSpecDifference(int varIndex) { return set_var_spec(14, varIndex); }
EXPORT int SetFormatSpecSum(int varIndex) { return set_var_spec(15, varIndex); }

/* ---- footnotes ---- */

/* A footnote to a dimension ('d'), its current category ('c'), or the cell at the current
 * categories of the table ('x'). */
static int dim_footnote(TABLE_ARGS, const char *name, char anchor, const char *footnotes)
{
    item *t;
    dimension *d;
    int rc = dim_find(TABLE, name, &t, &d);
    if (rc)
        return rc;
    char *key = anchor == 'd' ? xstrdup(d->name)
              : anchor == 'c' ? categories_key(d, 1) : categories_key(t->dims, t->ndims);
    if (!key)
        return E_NO_CATEGORY;
    add_footnote(t, key, footnotes);
    free(key);
    return E_OK;
}

EXPORT int AddCellFootnotes(DIM_ARGS, const char *footnotes)
{
    return dim_footnote(TABLE, dim, 'x', footnotes);
}

EXPORT int AddDimFootnotes(DIM_ARGS, const char *footnotes)
{
    return dim_footnote(TABLE, dim, 'd', footnotes);
}

EXPORT int AddCategoryFootnotes(DIM_ARGS, const char *footnotes)
{
    return dim_footnote(TABLE, dim, 'c', footnotes);
}

static int table_footnote(TABLE_ARGS, const char *anchor, const char *footnotes)
{
    item *t = table_find(TABLE);
    if (!t)
        return E_NO_TABLE;
    add_footnote(t, anchor, footnotes);
    return E_OK;
}

EXPORT int AddTitleFootnotes(const char *outline, const char *title, const char *templ,
                             const char *footnotes, int split)
{
    return table_footnote(TABLE, "title", footnotes);
}

EXPORT int AddOutlineFootnotes(const char *outline, const char *title, const char *templ,
                               const char *footnotes, int split)
{
    return table_footnote(TABLE, "outline", footnotes);
}

EXPORT int AddProcFootnotes(const char *footnotes)
{
    if (!S.procedure)
        return E_NO_PROCEDURE;
    sl_add(&notes, footnotes);
    return E_OK;
}

/* ---- text blocks ---- */

/* nSkip counts the lines advanced to reach the line, so 1 puts it right after the last. */
EXPORT int AddTextBlock(const char *outline, const char *name, const char *line, int nSkip)
{
    if (!S.procedure)
        return E_NO_PROCEDURE;
    item *b = items;
    while (b && (b->table || !same(b->title, name)))
        b = b->next;
    if (!b)
        b = item_new(0, outline, name, NULL, 0);
    for (int i = 1; i < nSkip; i++)
        sl_add(&b->lines, "");
    sl_add(&b->lines, line);
    return E_OK;
}

/* ---- the procedure's output ---- */

static void table_write(const item *t)
{
    if (!t->hide_title)
        out_printf("%s\n", t->title);
    if (t->caption)
        out_printf("%s\n", t->caption);
    for (int i = 0; i < t->keys.n; i++)
        out_printf("%s: %s\n", t->keys.items[i], t->values.items[i]);
    for (int i = 0; i < t->lines.n; i++)
        out_printf("%s\n", t->lines.items[i]);
    if (t->min_width || t->max_width)
        out_printf("Data column width: min %d, max %d points\n", t->min_width, t->max_width);
}

static void block_write(const item *b)
{
    out_printf("Text block %s\n", b->title);
    for (int i = 0; i < b->lines.n; i++)
        out_printf("%s\n", b->lines.items[i]);
}

static void items_clear(void)
{
    while (items) {
        item *t = items;
        items = t->next;
        item_free(t);
    }
    sl_clear(&notes);
}

void output_end_procedure(void)
{
    for (item *t = items; t; t = t->next) {
        if (t->table)
            table_write(t);
        else
            block_write(t);
    }
    for (int i = 0; i < notes.n; i++)
        out_printf("Note: %s\n", notes.items[i]);
    items_clear();
}

/* ---- the XML workspace ---- */

/* A handle of the workspace: a document, and the last text GetXmlUtf16 gave of it. */
typedef struct xhandle {
    char *name;
    xmlDocPtr doc;
    char *utf16;
    struct xhandle *next;
} xhandle;

static xhandle *handles;

static xhandle *handle_find(const char *name)
{
    for (xhandle *h = handles; h; h = h->next)
        if (same(h->name, name))
            return h;
    return NULL;
}

static void handle_free(xhandle *h)
{
    free(h->name);
    xmlFreeDoc(h->doc);
    free(h->utf16);
    free(h);
}

static void set_prop(xmlNodePtr node, const char *name, const char *fmt, ...)
    __attribute__((format(printf, 3, 4)));

static void set_prop(xmlNodePtr node, const char *name, const char *fmt, ...)
{
    char *value;
    va_list ap;
    va_start(ap, fmt);
    int n = vasprintf(&value, fmt, ap);
    va_end(ap);
    if (n < 0)
        return;
    xmlNewProp(node, BAD_CAST name, BAD_CAST value);
    free(value);
}

/* The active dataset's dictionary: <dictionary><variable name= label= type= width= format=
 * measurementLevel=><valueLabel value= label=/>...</variable>...</dictionary> */
static xmlDocPtr dictionary_doc(void)
{
    const dataset *ds = S.active;
    int err;
    static const char *levels[] = { "", "unknown", "nominal", "ordinal", "scale" };
    xmlDocPtr doc = xmlNewDoc(BAD_CAST "1.0");
    xmlNodePtr root = xmlNewNode(NULL, BAD_CAST "dictionary");
    xmlDocSetRootElement(doc, root);
    for (int i = 0; i < ds->nvars; i++) {
        const variable *v = &ds->vars[i];
        xmlNodePtr n = xmlNewChild(root, NULL, BAD_CAST "variable", NULL);
        set_prop(n, "name", "%s", v->name);
        set_prop(n, "label", "%s", v->label ? v->label : "");
        set_prop(n, "type", "%s", v->type ? "string" : "numeric");
        set_prop(n, "width", "%d", v->type);
        set_prop(n, "format", "%s", GetVariableFormat(i, &err));
        set_prop(n, "measurementLevel", "%s", v->measure >= 1 && v->measure <= 4 ? levels[v->measure] : "");
        for (int j = 0; j < v->nlabels; j++) {
            xmlNodePtr l = xmlNewChild(n, NULL, BAD_CAST "valueLabel", NULL);
            if (v->labels[j].str)
                set_prop(l, "value", "%s", v->labels[j].str);
            else
                set_prop(l, "value", "%.15g", v->labels[j].num);
            set_prop(l, "label", "%s", v->labels[j].label);
        }
    }
    return doc;
}

EXPORT int CreateXPathDictionary(const char *handle)
{
    if (!S.running)
        return E_NOT_RUNNING;
    xhandle *h = handle_find(handle);
    if (!h) {
        h = calloc(1, sizeof(xhandle));
        h->name = xstrdup(handle);
        h->next = handles;
        handles = h;
    }
    xmlFreeDoc(h->doc);
    h->doc = dictionary_doc();
    return E_OK;
}

EXPORT int RemoveXPathHandle(const char *handle)
{
    for (xhandle **p = &handles; *p; p = &(*p)->next)
        if (same((*p)->name, handle)) {
            xhandle *h = *p;
            *p = h->next;
            handle_free(h);
            return E_OK;
        }
    return E_XPATH_HANDLE;
}

EXPORT strlist *GetHandleList(int *errLevel)
{
    strlist *l = sl_new();
    for (xhandle *h = handles; h; h = h->next)
        sl_add(l, h->name);
    *errLevel = E_OK;
    return l;
}

static void xpath_silent(void *data, xmlErrorPtr error)
{
}

/* Adds the string value of each node, or of a result that is no node set. */
static void add_results(strlist *l, xmlXPathObjectPtr r)
{
    xmlChar *s;
    if (r->type != XPATH_NODESET) {
        s = xmlXPathCastToString(r);
        sl_add(l, (const char *)s);
        xmlFree(s);
        return;
    }
    for (int i = 0; r->nodesetval && i < r->nodesetval->nodeNr; i++) {
        s = xmlXPathCastNodeToString(r->nodesetval->nodeTab[i]);
        sl_add(l, (const char *)s);
        xmlFree(s);
    }
}

/* Evaluates expression from each node that context selects; an empty context is the root. */
EXPORT strlist *EvaluateXPath(const char *handle, const char *context, const char *expression,
                              int *errLevel)
{
    xhandle *h = handle_find(handle);
    if (!h) {
        *errLevel = E_XPATH_HANDLE;
        return NULL;
    }
    xmlXPathContextPtr ctx = xmlXPathNewContext(h->doc);
    ctx->error = xpath_silent;
    strlist *l = sl_new();
    int rc = E_OK;
    xmlXPathObjectPtr c = xmlXPathEvalExpression(BAD_CAST(context && *context ? context : "/"), ctx);
    if (!c || c->type != XPATH_NODESET)
        rc = E_XPATH_EXPR;
    for (int i = 0; !rc && c->nodesetval && i < c->nodesetval->nodeNr; i++) {
        ctx->node = c->nodesetval->nodeTab[i];
        xmlXPathObjectPtr r = xmlXPathEvalExpression(BAD_CAST(expression ? expression : ""), ctx);
        if (!r) {
            rc = E_XPATH_EXPR;
            break;
        }
        add_results(l, r);
        xmlXPathFreeObject(r);
    }
    xmlXPathFreeObject(c);
    xmlXPathFreeContext(ctx);
    *errLevel = rc;
    if (rc) {
        sl_clear(l);
        free(l);
        l = NULL;
    }
    return l;
}

/* UTF-8 text as NUL-terminated UTF-16LE. */
static char *utf16_text(const char *s)
{
    size_t in = strlen(s), out = 2 * in;
    char *buf = calloc(1, out + 2), *o = buf, *i = (char *)s;
    iconv_t cd = iconv_open("UTF-16LE", "UTF-8");
    iconv(cd, &i, &in, &o, &out);
    iconv_close(cd);
    return buf;
}

/* The document as UTF-16LE text, owned by the handle until the next call or its removal. */
EXPORT const char *GetXmlUtf16(const char *handle, int *errLevel)
{
    xhandle *h = handle_find(handle);
    if (!h) {
        *errLevel = E_XPATH_HANDLE;
        return NULL;
    }
    xmlBufferPtr buf = xmlBufferCreate();
    xmlSaveCtxtPtr save = xmlSaveToBuffer(buf, "UTF-8", XML_SAVE_FORMAT | XML_SAVE_NO_DECL);
    xmlSaveDoc(save, h->doc);
    xmlSaveClose(save);
    char *text;
    if (asprintf(&text, "<?xml version=\"1.0\" encoding=\"UTF-16\"?>\n%s",
                 (const char *)xmlBufferContent(buf)) >= 0) {
        free(h->utf16);
        h->utf16 = utf16_text(text);
        free(text);
    }
    xmlBufferFree(buf);
    *errLevel = E_OK;
    return h->utf16;
}

void output_reset(void)
{
    items_clear();
    spec = SPEC_COUNT;
    spec_var = -1;
    while (handles) {
        xhandle *h = handles;
        handles = h->next;
        handle_free(h);
    }
}
