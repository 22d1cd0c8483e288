/* Stand-in for user32's SystemParametersInfo: only the font smoothing setting (get 74, set 75), kept as state. */
static int smoothing = 1;

int SystemParametersInfo(unsigned action, unsigned param, unsigned *value, unsigned winini)
{
    if (action == 74) { if (value) *value = smoothing; return 1; }
    if (action == 75) { smoothing = param != 0; return 1; }
    return 0;
}
