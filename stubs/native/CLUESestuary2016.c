/* Stand-in for CLUESestuary2016.dll (estuary dilution model): a plain tidal-prism dilution. */

/* Per tide (T = 12.42 h) the river brings Q*T m3 of fresh water and the tide (1 - b)*P m3 of new ocean
   water (P tidal prism m3, b return fraction: the share of the ebb water that comes back on the flood).
   Dilution of river water:  D = (Q*T + (1 - b)*P) / (Q*T)
   Flushing time, days:      Tr = V / (Q*T + (1 - b)*P) * T / 86400   (V estuary volume m3, Q m3/s).
   EstN (the estuary number) selects nothing here. */
void CLUESestuary(float *EstN, float *Qflo, float *Vol, float *Prism, float *bret, float *D, float *Tr)
{
    double T = 12.42 * 3600, fresh = *Qflo * T, ocean = (1 - *bret) * *Prism;
    *D = (fresh + ocean) / fresh;
    *Tr = *Vol / (fresh + ocean) * T / 86400;
}
