/* Stand-in for CluesMod.dll (model input preparation): splits Clues_modprep.txt into the four model input files. */
#include "native.h"

#define MODPREP_COLS 92

/* Reads one row of Clues_modprep.txt (VB WriteLine: comma-separated, strings quoted) into v[1..92];
   strings read as 0. Returns 0 at the end of the file. */
static int read_row(FILE *f, double *v)
{
    static char line[16384];
    char *p = line;
    int k = 0;
    if (!fgets(line, sizeof line, f)) return 0;
    while (*p && *p != '\n' && *p != '\r' && k < MODPREP_COLS) {
        if (*p == '"') { p = strchr(p + 1, '"'); p = p ? p + 1 : line + strlen(line); v[++k] = 0; }
        else v[++k] = strtod(p, &p);
        while (*p && *p != ',' && *p != '\n') p++;
        if (*p == ',') p++;
    }
    return k > 0;
}

static double max0(double x) { return x > 0 ? x : 0; }

/* Multiplier in percent of a scenario percentage pc and stocking rate sr (both percent). */
static double mul(double pc, double sr) { return pc * sr / 100; }

static void put(FILE *f, const double *r, int n)
{
    for (int i = 0; i < n; i++) fprintf(f, i ? " %.10g" : "%.10g", r[i]);
    fputc('\n', f);
}

/* Column numbers below are those of the Clues_modprep.txt row written by Clues_Process.save_sel2b (1-based). */
void CluesMod(const char *in, int in_len, const char *o1, int o1_len, const char *o2, int o2_len,
              const char *o3, int o3_len, const char *o4, int o4_len)
{
    char path[4096];
    double v[MODPREP_COLS + 1], n[N_COLS], p[P_COLS], e[E_COLS], s[S_COLS];
    FILE *fi, *fn, *fp, *fe, *fs;
    np_path(path, in, in_len);
    if (!(fi = fopen(path, "r"))) { fprintf(stderr, "cannot open %s\n", path); return; }
    np_path(path, o1, o1_len); fn = fopen(path, "w");
    np_path(path, o2, o2_len); fp = fopen(path, "w");
    np_path(path, o3, o3_len); fe = fopen(path, "w");
    np_path(path, o4, o4_len); fs = fopen(path, "w");
    np_header(fn, N_NAMES, N_COLS); np_header(fp, P_NAMES, P_COLS);
    np_header(fe, E_NAMES, E_COLS); np_header(fs, S_NAMES, S_COLS);
    read_row(fi, v); /* the 51 labels */
    while (memset(v, 0, sizeof v), read_row(fi, v)) {
        double A = v[9], dairy = v[14], deer = v[15], sbi = v[16], sbh = v[17], sbhi = v[18];
        double othpast = v[19], tuss = v[20], trees = v[31];
        double exotic = max0(v[30] - v[10] - v[12]); /* the plantation forest left after the scenario's share moved to othpast */
        double srsb = (v[53] + v[54]) / 2;          /* sheep and beef share the sheep & beef classes */
        double sb = sbi + sbh + sbhi, past = dairy + deer + sb + othpast;
        /* percentages per class: TN, TP, EC, Sd at 56 + 4*g, g = dairy, inten, hill, high, deer */
        double mdairy[4], mdeer[4], msbi[4], msbh[4], msbhi[4];
        for (int k = 0; k < 4; k++) {
            mdairy[k] = mul(v[56 + k], v[52]); msbi[k] = mul(v[60 + k], srsb); msbh[k] = mul(v[64 + k], srsb);
            msbhi[k] = mul(v[68 + k], srsb); mdeer[k] = mul(v[72 + k], v[55]);
        }
        double head[5] = {v[1], v[3], v[4], v[6], A};

        memcpy(n, head, sizeof head);
        double nsrc[12] = {v[10], exotic, v[12], v[13], dairy, deer, sbi, sbh, sbhi, othpast, tuss, v[21]};
        double nmul[12] = {100, 100, 100, 100, mdairy[0], mdeer[0], msbi[0], msbh[0], msbhi[0], 100, 100, 100};
        memcpy(n + 5, nsrc, sizeof nsrc); memcpy(n + 17, nmul, sizeof nmul);
        n[29] = v[23]; n[30] = v[25];
        put(fn, n, N_COLS);

        memcpy(p, head, sizeof head);
        double psrc[6] = {trees, max0(A - trees - dairy - sbi - sbh - deer), dairy, sbi, sbh, deer};
        double pmul[6] = {100, 100, mdairy[1], msbi[1], msbh[1], mdeer[1]};
        double econ[18] = {dairy, deer, sbi, sbh, sbhi, othpast, tuss, v[10], exotic, v[12], v[13],
                           v[42], v[43], v[44], v[45], v[46], v[47], 0};
        double used = 0;
        for (int k = 0; k < 17; k++) used += econ[k];
        econ[17] = max0(A - used);
        memcpy(p + 5, psrc, sizeof psrc); memcpy(p + 11, pmul, sizeof pmul);
        p[17] = v[24]; p[18] = v[26];
        memcpy(p + 19, econ, sizeof econ); memcpy(p + 37, v + 52, 4 * sizeof *v);
        put(fp, p, P_COLS);

        double ehead[4] = {v[1], v[3], v[4], A};
        memcpy(e, ehead, sizeof ehead);
        e[4] = dairy; e[5] = deer; e[6] = sb; e[7] = max0(A - dairy - deer - sb);
        e[8] = mdairy[2]; e[9] = mdeer[2];
        e[10] = sb > 0 ? (sbi * msbi[2] + sbh * msbh[2] + sbhi * msbhi[2]) / sb : 100;
        e[11] = v[34];
        put(fe, e, E_COLS);

        memcpy(s, ehead, sizeof ehead);
        s[4] = trees; s[5] = past; s[6] = tuss; s[7] = max0(A - trees - past - tuss);
        s[8] = 100; s[10] = 100; s[11] = 100;
        s[9] = past > 0 ? (dairy * mdairy[3] + deer * mdeer[3] + sbi * msbi[3] + sbh * msbh[3] + sbhi * msbhi[3]
                           + othpast * 100) / past : 100;
        put(fs, s, S_COLS);
    }
    fclose(fi); fclose(fn); fclose(fp); fclose(fe); fclose(fs);
}
