/* Stand-in for mySortS.dll (model input sort): copies a sparrowIn* file with its records sorted by HYDSEQ, ascending. */
#include "native.h"

static int by_hydseq(const void *a, const void *b)
{
    double x = *(const double *)a, y = *(const double *)b;
    return x < y ? -1 : x > y;
}

/* Nvar is the number of values per record; the header line is copied as it is. */
void mySortS(const char *in, int in_len, const char *out, int out_len, int *Nvar)
{
    char path[4096], head[8192] = "";
    int n, nvar = *Nvar;
    FILE *f;
    np_path(path, in, in_len);
    if ((f = fopen(path, "r"))) { if (!fgets(head, sizeof head, f)) head[0] = 0; fclose(f); }
    double *r = np_read(path, nvar, &n);
    qsort(r, n, nvar * sizeof *r, by_hydseq);
    np_path(path, out, out_len);
    f = fopen(path, "w");
    fputs(head, f);
    for (int i = 0; i < n; i++)
        for (int j = 0; j < nvar; j++) fprintf(f, j < nvar - 1 ? "%.10g " : "%.10g\n", r[i * nvar + j]);
    fclose(f);
    free(r);
}
