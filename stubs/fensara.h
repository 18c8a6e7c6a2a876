/*
 * Plain stand-in for the native backend engine behind the DllImport name "spssxd.dll".
 * The real engine is a host program that can't be had here. This stand-in, written from the
 * calls of DotNetInvokeFensara, keeps its state in memory for the life of the process and
 * writes its output as plain text. Built as spssxd.dll.so, the name .NET probes on Linux.
 *
 * Files: common.c (session, output, data model, string lists), core.c (commands, the active
 * dataset's dictionary, cursors, procedures), datastep.c (datasets in a data step),
 * output.c (pivot tables, text blocks, footnotes, XML workspace).
 */
#ifndef FENSARA_H
#define FENSARA_H

#include <stdio.h>

#define EXPORT __attribute__((visibility("default")))

/* Error levels. Each has a record in the controller's message table (messager.err). */
enum {
    E_OK = 0,
    E_NOT_RUNNING = 9,
    E_VAR_INDEX = 10,
    E_NO_CURSOR = 11,
    E_CURSOR_ACCESS = 12,
    E_NO_PROCEDURE = 13,
    E_PROCEDURE_ACTIVE = 14,
    E_NO_DATASTEP = 15,
    E_NAME_IN_USE = 16,
    E_XPATH_HANDLE = 18,
    E_XPATH_EXPR = 19,
    E_NO_TABLE = 20,
    E_NO_DIMENSION = 21,
    E_NOT_FOUND = 22,
    E_END_OF_CASES = 23,   /* a warning */
    E_NO_CASE = 24,
    E_COMMAND = 25,
    E_END_SPLIT = 26,      /* a warning */
    E_VAR_NAME = 27,
    E_CASE_INDEX = 97,
    E_NO_DATASET = 99,
    E_CURSOR_OPEN = 1025,
    E_NO_CATEGORY = 1052,
    E_MEASURE = 34,
    E_ALIGN = 35,
    E_STRING_VAR_VALUE = 56,  /* the value does not suit a string variable */
    E_NUMERIC_VAR_VALUE = 57, /* the value does not suit a numeric variable */
    E_BLANK_NAME = 87,        /* a blank dataset name */
    E_VAR_TYPE = 1006,
    E_FORMAT_TYPE = 1022,
    E_MRSET = 1063,
    E_FILE = 1065             /* the file can't be written */
};

/* A list of strings, each owned by the list. Also the handle of the string list exports. */
typedef struct {
    int n;
    char **items;
} strlist;

typedef struct {
    char *name;
    strlist values;
} attribute;

typedef struct {
    int n;
    attribute *items;
} attrlist;

typedef struct {
    double num;      /* numeric variables */
    char *str;       /* string variables; NULL for numeric ones */
    char *label;
} value_label;

typedef struct {
    char *name;
    char *label;
    int type;                 /* 0 numeric, else the string width in bytes */
    int fmt_type, fmt_width, fmt_dec;
    int measure;              /* 1 unknown, 2 nominal, 3 ordinal, 4 scale */
    int align;                /* 0 left, 1 right, 2 center */
    int column_width;
    int miss_format;          /* 0..3 discrete values, -2 range, -3 range plus one value */
    double nmiss[3];
    char *cmiss[3];
    int nlabels;
    value_label *labels;
    attrlist attrs;
} variable;

typedef struct {
    double num;               /* SYSMIS when missing */
    char *str;                /* string variables: always allocated, "" when blank */
} cell;

typedef struct {
    char *name;
    char *label;
    int code;                 /* 1 categories, 2 dichotomies */
    char *counted;
    int type;                 /* 0 numeric, else string width */
    strlist vars;
} mrset;

typedef struct dataset {
    char *name;
    int nvars;
    variable *vars;
    int ncases;
    cell **cases;             /* cases[row][variable] */
    attrlist attrs;           /* data file attributes */
    int nsets;
    mrset *sets;
    struct dataset *next;
} dataset;

/* The session: one per process, emptied by StartFensara and StopFensara. */
typedef struct {
    int running;
    int xdrive;
    int utf8;
    FILE *out;                /* the -out file, else stdout */
    dataset *datasets;        /* every dataset of the session */
    dataset *active;          /* the active dataset; never NULL while running */
    strlist split;            /* SPLIT FILE variables */
    char *weight;             /* WEIGHT variable, NULL when none */
    char *procedure;          /* name of the active procedure, NULL when none */
} session;

extern session S;
extern const double SYSMIS;

/* strings */
char *xstrdup(const char *s);                /* NULL gives "" */
char *xstrndup(const char *s, int n);
void xfree_str(char **s);                    /* frees and sets NULL */
int streq_nocase(const char *a, const char *b);

/* string lists */
strlist *sl_new(void);
void sl_add(strlist *l, const char *s);
void sl_clear(strlist *l);
int sl_find(const strlist *l, const char *s);  /* index or -1 */
void sl_copy(strlist *dst, const strlist *src);

/* attributes */
attribute *attr_find(attrlist *l, const char *name);
void attr_set(attrlist *l, const char *name, int index, const char *value);  /* index -1 appends */
void attr_put(attrlist *l, const char *name, const char *const *values, int n);  /* replaces all */
int attr_del(attrlist *l, const char *name);   /* 0 or E_NOT_FOUND */
void attr_clear(attrlist *l);
void attr_copy(attrlist *dst, const attrlist *src);

/* output: every line goes to S.out and is flushed at once */
void out_printf(const char *fmt, ...) __attribute__((format(printf, 1, 2)));

/* data model */
dataset *ds_find(const char *name);          /* "*" gives the active dataset */
dataset *ds_create(const char *name);        /* new, empty, added to the session */
void ds_free(dataset *ds);                   /* unlinks it from the session and frees it */
dataset *ds_copy(const dataset *src, const char *name);
int ds_var_index(const dataset *ds, const char *name);    /* index or -1 */
variable *ds_var(dataset *ds, const char *name);          /* NULL when unknown */
int ds_insert_var(dataset *ds, int index, const char *name, int type);   /* 0, E_VAR_INDEX or E_NAME_IN_USE */
int ds_delete_var(dataset *ds, int index);                /* 0 or E_VAR_INDEX */
int ds_insert_case(dataset *ds, int row);                 /* 0 or E_CASE_INDEX; cells missing/blank */
int ds_delete_case(dataset *ds, int row);                 /* 0 or E_CASE_INDEX */
void cell_set_str(cell *c, const variable *v, const char *s);  /* copies, cut to the variable's width */
void ds_new_name(char *buf, int size);                    /* a name no dataset has */
int label_index(const variable *v, double num, const char *str);   /* -1 when unlabelled */
void label_put(variable *v, double num, const char *str, const char *label);  /* adds or replaces */

/* core.c: the format of the active dataset's variable index, as "F8.2"; NULL with *err set. */
const char *GetVariableFormat(int index, int *err);

/* Each part forgets its own state when the session starts or stops. */
void core_reset(void);
void datastep_reset(void);
void output_reset(void);
/* Part 3: writes the active procedure's tables, text blocks and notes; called by EndProcedure. */
void output_end_procedure(void);

/* Part 1's readers of the active dataset (core.c), which the data step reuses on its datasets. */
int HasCursor(int *hasCur);
int GetVarNMissingValues(int index, int *format, double *v1, double *v2, double *v3);
int GetVarCMissingValues(int index, int *format, char *v1, char *v2, char *v3);
int GetNValueLabels(int index, double **values, char ***labels, int *n);
int GetCValueLabels(int index, char ***values, char ***labels, int *n);
int GetVarAttributeNames(int index, char ***names, int *n);
int GetVarAttributes(int index, const char *attrName, char ***values, int *n);
int GetDataFileAttributeNames(char ***names, int *n);
int GetDataFileAttributes(const char *attrName, char ***values, int *n);
strlist *GetMultiResponseSetNames(int *err);
void GetMultiResponseSet(const char *name, char **label, int *code, char **counted,
                         int *type, strlist **vars, int *err);

/* The data step's release of a string array (datastep.c), which core.c's Free calls share. */
int FreeStringArray(char **array, int length);

#endif
