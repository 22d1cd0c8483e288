/* Stand-in helpers shared by the model stand-ins (CluesMod, mySortS, rSparrow*): paths, number files, parameters, column layouts. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

/* The model input files (sparrowIn*.txt and their sorted copies): one header line naming the columns,
   then one record per reach of numbers separated by blanks. Areas in m2, MEANQ in m3/s, multipliers in
   percent (100 = unchanged), point loads: N and P in t/yr, E. coli in 10^15/yr. */
#define N_COLS 31
static const char *const N_NAMES[N_COLS] = {"HYDSEQ", "FROMNODE", "TONODE", "MEANQ", "AREA",
    "NATIVE", "EXOTIC", "SCRUB", "URBAN", "DAIRY", "DEER", "SBI", "SBH", "SBHI", "OTHPAST", "TUSS", "OTHNONPAST",
    "M_NATIVE", "M_EXOTIC", "M_SCRUB", "M_URBAN", "M_DAIRY", "M_DEER", "M_SBI", "M_SBH", "M_SBHI", "M_OTHPAST",
    "M_TUSS", "M_OTHNONPAST", "PSN", "IMPN"};
#define P_COLS 41
static const char *const P_NAMES[P_COLS] = {"HYDSEQ", "FROMNODE", "TONODE", "MEANQ", "AREA",
    "TREES", "OTHNONPA", "DAIRY", "SBI", "SBH", "DEER", "M_TREES", "M_OTHNONPA", "M_DAIRY", "M_SBI", "M_SBH", "M_DEER",
    "PSP", "IMPP", "E_DAIRY", "E_DEER", "E_SBI", "E_SBH", "E_SBHI", "E_OTHPAST", "E_TUSS", "E_NATIVE", "E_EXOTIC",
    "E_SCRUB", "E_URBAN", "E_MAIZE", "E_ONIONS", "E_POTATOES", "E_KIWIFRUIT", "E_APPLES", "E_GRAPES", "E_OTHER",
    "SRDAIRY", "SRSHEEP", "SRBEEF", "SRDEER"};
#define E_COLS 12
static const char *const E_NAMES[E_COLS] = {"HYDSEQ", "FROMNODE", "TONODE", "AREA",
    "DAIRY", "DEER", "SHEEPBEEF", "OTHER", "M_DAIRY", "M_DEER", "M_SHEEPBEEF", "PSE"};
#define S_COLS 12
static const char *const S_NAMES[S_COLS] = {"HYDSEQ", "FROMNODE", "TONODE", "AREA",
    "TREES", "PAST", "TUSS", "OTHER", "M_TREES", "M_PAST", "M_TUSS", "M_OTHER"};

/* Copies a path the VB code passes with its length, turning '\' into '/'. */
static inline void np_path(char *dst, const char *s, int len)
{
    int i;
    for (i = 0; i < len && s[i] && i < 4095; i++)
        dst[i] = s[i] == '\\' ? '/' : s[i];
    dst[i] = 0;
}

/* Reads a model input file: skips the header line, then records of ncol numbers. */
static inline double *np_read(const char *path, int ncol, int *n)
{
    FILE *f = fopen(path, "r");
    double *v = NULL, x;
    int k = 0, cap = 0, c;
    *n = 0;
    if (!f) { fprintf(stderr, "cannot open %s\n", path); return NULL; }
    while ((c = fgetc(f)) != EOF && c != '\n') ;
    while (fscanf(f, "%lf", &x) == 1) {
        if (k == cap) v = realloc(v, (cap = cap ? 2 * cap : 1024) * sizeof *v);
        v[k++] = x;
    }
    fclose(f);
    *n = k / ncol;
    return v;
}

static inline void np_header(FILE *f, const char *const *names, int ncol)
{
    for (int i = 0; i < ncol; i++) fprintf(f, i ? " %s" : "%s", names[i]);
    fputc('\n', f);
}
