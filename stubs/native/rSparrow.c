/* Stand-in for the rSparrowN/rsparrowP/rSparrowE/rSparrowS model libraries (no package serves the model): land-use export coefficients routed down the reach network. */
#include "native.h"

/* A parameter file (spParam*.txt): lines of a name and numbers, '#' starts a comment. The names are
   the input columns they apply to, plus DELIVER. */
static struct { char key[32]; double v[16]; } par[64];
static int npar;

static void read_par(const char *path)
{
    char line[1024], *t;
    FILE *f = fopen(path, "r");
    npar = 0;
    if (!f) { fprintf(stderr, "cannot open %s\n", path); return; }
    while (npar < 64 && fgets(line, sizeof line, f)) {
        if ((t = strchr(line, '#'))) *t = 0;
        if (!(t = strtok(line, " \t\r\n"))) continue;
        snprintf(par[npar].key, sizeof par[npar].key, "%s", t);
        for (int k = 0; k < 16 && (t = strtok(NULL, " \t\r\n")); k++) par[npar].v[k] = atof(t);
        npar++;
    }
    fclose(f);
}

static double get(const char *key, int i)
{
    for (int k = 0; k < npar; k++)
        if (!strcmp(par[k].key, key)) return par[k].v[i];
    fprintf(stderr, "no parameter %s\n", key);
    return 0;
}

/* One model run. Per reach and source: loc/aloc the local load and area, tot/atot the same routed
   (the reach's own plus what the reaches draining into it pass on). Slot m holds the point loads and
   the whole reach area. Loads in kg/yr (E. coli in 10^9/yr), areas in ha. */
typedef struct {
    int n, m, ncol;
    double *r, *loc, *tot, *aloc, *atot;
    int *down; /* the reach downstream (to-node = its from-node), -1 at an outlet */
} model_t;

typedef struct { double node; int i; } node_t;

static int by_node(const void *a, const void *b)
{
    double x = ((const node_t *)a)->node, y = ((const node_t *)b)->node;
    return x < y ? -1 : x > y;
}

/* Reads the sorted input and the parameters and routes the loads. Columns: 1 FROMNODE, 2 TONODE,
   area = the reach area, src.. the m source areas, mul.. percent multipliers of the first nmul
   sources, pt.. npt point loads converted to load units by ptscale. */
static int run(model_t *M, const char *in, int inl, const char *pf, int pfl, int ncol, const char *const *names,
               int area, int src, int m, int mul, int nmul, int pt, int npt, double ptscale)
{
    char path[4096];
    double coef[16], deliver;
    int n, w = m + 1;
    np_path(path, pf, pfl);
    read_par(path);
    np_path(path, in, inl);
    double *r = np_read(path, ncol, &n);
    if (!r) return 0;
    for (int k = 0; k < m; k++) coef[k] = get(names[src + k], 0);
    deliver = get("DELIVER", 0);
    M->n = n; M->m = m; M->ncol = ncol; M->r = r;
    M->loc = calloc(n * w, sizeof(double)); M->tot = calloc(n * w, sizeof(double));
    M->aloc = calloc(n * w, sizeof(double)); M->atot = calloc(n * w, sizeof(double));
    M->down = malloc(n * sizeof(int));
    for (int i = 0; i < n; i++) {
        double *x = r + i * ncol;
        for (int k = 0; k < m; k++) {
            M->aloc[i * w + k] = x[src + k] / 1e4;
            M->loc[i * w + k] = x[src + k] / 1e4 * coef[k] * (k < nmul ? x[mul + k] / 100 : 1);
        }
        for (int k = 0; k < npt; k++) M->loc[i * w + m] += x[pt + k] * ptscale;
        M->aloc[i * w + m] = x[area] / 1e4;
    }
    /* Rows are in ascending HYDSEQ, so every reach comes after the reaches draining into it. */
    node_t *s = malloc(n * sizeof *s), key;
    for (int i = 0; i < n; i++) { s[i].node = r[i * ncol + 1]; s[i].i = i; }
    qsort(s, n, sizeof *s, by_node);
    for (int i = 0; i < n; i++) {
        key.node = r[i * ncol + 2];
        node_t *h = bsearch(&key, s, n, sizeof *s, by_node);
        M->down[i] = h && h->i > i ? h->i : -1;
    }
    free(s);
    memcpy(M->tot, M->loc, n * w * sizeof(double));
    memcpy(M->atot, M->aloc, n * w * sizeof(double));
    for (int i = 0; i < n; i++) {
        int d = M->down[i];
        if (d < 0) continue;
        for (int k = 0; k <= m; k++) {
            M->tot[d * w + k] += deliver * M->tot[i * w + k];
            M->atot[d * w + k] += M->atot[i * w + k];
        }
    }
    return 1;
}

static double sum(const double *v, int n)
{
    double s = 0;
    for (int k = 0; k < n; k++) s += v[k];
    return s;
}

/* A reach's routed load, and its local (generated) load per ha of the reach area. */
static double total(model_t *M, int i) { return sum(M->tot + i * (M->m + 1), M->m + 1); }

static double yield(model_t *M, int i)
{
    double a = M->aloc[i * (M->m + 1) + M->m];
    return a > 0 ? sum(M->loc + i * (M->m + 1), M->m + 1) / a : 0;
}

/* Opens the output file, or with a name the file of that name in the output file's folder. */
static FILE *open_out(const char *out, int outl, const char *name)
{
    char path[4096], *slash;
    np_path(path, out, outl);
    if (name && (slash = strrchr(path, '/'))) strcpy(slash + 1, name);
    return fopen(path, "w");
}

/* Concentration in g/m3 of a load in t/yr carried by a flow in m3/s (0 without flow). */
static double conc(double t, double q) { return q > 0 ? t * 1e6 / (q * 31557600.0) : 0; }

/* sparrown.dat, sparrowP.dat, sparrowS.dat: HYDSEQ, then a (load, ha) pair per source, local, then routed. */
static void write_dat(model_t *M, const char *out, int outl, const char *name, double scale)
{
    FILE *f = open_out(out, outl, name);
    int w = M->m + 1;
    for (int i = 0; i < M->n; i++) {
        fprintf(f, "%.0f", M->r[i * M->ncol]);
        for (int k = 0; k < M->m; k++) fprintf(f, ",%.10g,%.10g", M->loc[i * w + k] * scale, M->aloc[i * w + k]);
        for (int k = 0; k < M->m; k++) fprintf(f, ",%.10g,%.10g", M->tot[i * w + k] * scale, M->atot[i * w + k]);
        fputc('\n', f);
    }
    fclose(f);
}

static void done(model_t *M)
{
    free(M->r); free(M->loc); free(M->tot); free(M->aloc); free(M->atot); free(M->down);
}

/* The count arguments (nsource, ndeliver, ndisplay) are not needed: each layout is fixed (native.h). */

/* sparrowOut.txt: a header of 2 tokens, then HYDSEQ, NLOAD t/yr, NCYIELD kg/ha/yr (local), NCONC g/m3. */
void rSparrowN(const char *in, int inl, const char *pf, int pfl, const char *out, int outl, int *nsource, int *ndeliver)
{
    model_t M;
    if (!run(&M, in, inl, pf, pfl, N_COLS, N_NAMES, 4, 5, 12, 17, 12, 29, 2, 1000)) return;
    FILE *f = open_out(out, outl, NULL);
    fprintf(f, "\"HYDSEQ NLOAD NCYIELD NCONC\",%d\n", M.n);
    for (int i = 0; i < M.n; i++) {
        double *x = M.r + i * N_COLS, t = total(&M, i) / 1000;
        fprintf(f, "%.0f,%.10g,%.10g,%.10g\n", x[0], t, yield(&M, i), conc(t, x[3]));
    }
    fclose(f);
    write_dat(&M, out, outl, "sparrown.dat", 1);
    done(&M);
}

/* sparrowOutP.txt: a header of 1 token, then per reach 22 fields: HYDSEQ, PLOAD t/yr, the 14 economic
   totals (OUTPUT .. Protein, land-use area x per-ha coefficient x stocking rate), OVRNLOSS and OVRPLOSS
   (farm N and P losses, t/yr), routed area m2, PCYIELD kg/ha/yr (local), PCONC g/m3, STRTREACH (1 at an
   outlet: the reach whose loads leave the run's network, which the estuary and the results table sum).
   Economic coefficients: lines E_<land use> with 16 numbers per ha: the 14 economic values, then N and
   P loss in kg. */
void rsparrowP(const char *in, int inl, const char *pf, int pfl, const char *out, int outl, int *nsource, int *ndeliver, int *ndisplay)
{
    model_t M;
    double c[18][16];
    if (!run(&M, in, inl, pf, pfl, P_COLS, P_NAMES, 4, 5, 6, 11, 6, 17, 2, 1000)) return;
    for (int l = 0; l < 18; l++)
        for (int j = 0; j < 16; j++) c[l][j] = get(P_NAMES[19 + l], j);
    FILE *f = open_out(out, outl, NULL);
    fprintf(f, "\"HYDSEQ PLOAD OUTPUT FWE CFS GDP OF_FTE FTE Foss_Fuel Oth_Enrgy D_GHG T_GHG Transp RatesTx"
               " Energy Protein OVRNLOSS OVRPLOSS AREA PCYIELD PCONC STRTREACH\"\n");
    for (int i = 0; i < M.n; i++) {
        double *x = M.r + i * P_COLS, t = total(&M, i) / 1000, e[16] = {0};
        for (int l = 0; l < 18; l++) {
            double sr = l == 0 ? x[37] : l == 1 ? x[40] : l <= 4 ? (x[38] + x[39]) / 2 : 100;
            for (int j = 0; j < 16; j++) e[j] += x[19 + l] / 1e4 * c[l][j] * sr / 100;
        }
        fprintf(f, "%.0f,%.10g", x[0], t);
        for (int j = 0; j < 14; j++) fprintf(f, ",%.10g", e[j]);
        fprintf(f, ",%.10g,%.10g,%.10g,%.10g,%.10g,%d\n", e[14] / 1000, e[15] / 1000, M.atot[i * 7 + 6] * 1e4,
                yield(&M, i), conc(t, x[3]), M.down[i] < 0);
    }
    fclose(f);
    write_dat(&M, out, outl, "sparrowP.dat", 1);
    done(&M);
}

/* A header of 2 tokens, then HYDSEQ, the routed load x scale, the local yield per ha. */
static void write_load(model_t *M, const char *out, int outl, const char *head, double scale)
{
    FILE *f = open_out(out, outl, NULL);
    fprintf(f, "\"%s\",%d\n", head, M->n);
    for (int i = 0; i < M->n; i++)
        fprintf(f, "%.0f,%.10g,%.10g\n", M->r[i * M->ncol], total(M, i) * scale, yield(M, i));
    fclose(f);
}

/* sparrowOutE.txt: HYDSEQ, ECOLI 10^15/yr, ECOLIYLD 10^9/ha/yr (local). */
void rSparrowE(const char *in, int inl, const char *pf, int pfl, const char *out, int outl, int *nsource, int *ndeliver)
{
    model_t M;
    if (!run(&M, in, inl, pf, pfl, E_COLS, E_NAMES, 3, 4, 4, 8, 3, 11, 1, 1e6)) return;
    write_load(&M, out, outl, "HYDSEQ ECOLI ECOLIYLD", 1e-6);
    done(&M);
}

/* sparrowOutSeD.txt: HYDSEQ, SED kt/yr, SEDYIELD kg/ha/yr (local); sparrowS.dat loads in t/yr. */
void rSparrowS(const char *in, int inl, const char *pf, int pfl, const char *out, int outl, int *nsource, int *ndeliver)
{
    model_t M;
    if (!run(&M, in, inl, pf, pfl, S_COLS, S_NAMES, 3, 4, 4, 8, 4, 0, 0, 0)) return;
    write_load(&M, out, outl, "HYDSEQ SED SEDYIELD", 1e-6);
    write_dat(&M, out, outl, "sparrowS.dat", 1e-3);
    done(&M);
}
