/* Stand-in for dcdll.dll, the clock's display logic (a Windows DLL that can't be had here).
 * _davtronm803 works out the two displays from the plane data and the buttons, as Chrono steps
 * them: the upper shows the voltage or, after a volt/OAT press, the temperature; the lower shows
 * UT, LT, FT or ET, one select press each. With select and control held on FT or ET it applies
 * the time dialled in the environment variable DC_DIAL (H:MM:SS). dc_convert, exported as
 * "@dc_convert$qp3tdcpa11$i" by dcdll.ld, turns the displays into 5 lines of 11 characters. */
#include <math.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>

typedef struct {
    int line, mode_ut, mode_lt, mode_ft, mode_et, dot_time, dot_value;
    unsigned char digits[8]; /* upper display in 0 to 3, lower in 4 to 7 */
    int button_select, button_control, button_oat;
} tdc;

typedef struct {
    double fbattery, fVoltage, fCelsius, fUTHours, fUTMinutes, fUTSeconds, fLTHours;
    double fFTHours, fFTMinutes, fFTSeconds, fFTAlarmHours, fFTAlarmMinutes, fFTAlarmFlash;
    double fETHours, fETMinutes, fETSeconds, fETCounter, fETAlarmFlash, fGround;
    int set_uttime, set_lttime, set_fttime, set_ftflash, set_ftalarm, set_ettime, set_etflash, set_etcounter;
} tplanedata;

enum { UT, LT, FT, ET };
enum { MINUS = 36, SPACE = 39 }; /* symbols: 0-9, A-Z from 10, -, |, / and space */
#define LETTER(c) ((c) - 'A' + 10)

static const char *names[] = { "UT", "LT", "FT", "ET" };
static int shown, show_celsius, select_held, oat_held;

static void two_digits(unsigned char *at, double value)
{
    at[0] = (int)value / 10 % 10;
    at[1] = (int)value % 10;
}

/* Hours and minutes, or minutes and seconds while the hours are 0. */
static void duration(unsigned char *at, double hours, double minutes, double seconds)
{
    two_digits(at, hours > 0 ? hours : minutes);
    two_digits(at + 2, hours > 0 ? minutes : seconds);
}

static void dial(tplanedata *p)
{
    int h, m, s;
    const char *dialled = getenv("DC_DIAL");
    if (!dialled || sscanf(dialled, "%d:%d:%d", &h, &m, &s) != 3)
        return;
    if (shown == FT) {
        p->fFTAlarmHours = h;
        p->fFTAlarmMinutes = m;
        p->set_fttime = 1;
    } else {
        p->fETHours = h;
        p->fETMinutes = m;
        p->fETSeconds = s;
        p->set_ettime = 1;
    }
}

/* The alarm flag of the time shown, if it has one. */
static double *alarm_of(tplanedata *p)
{
    return shown == FT ? &p->fFTAlarmFlash : shown == ET ? &p->fETAlarmFlash : NULL;
}

void _davtronm803(tplanedata *p, tdc *dc)
{
    if (dc->button_oat && !oat_held)
        show_celsius = !show_celsius;
    oat_held = dc->button_oat;

    double *alarm = alarm_of(p);
    /* A select press on a flashing time only acknowledges the alarm, whose flag Chrono clears. */
    if (dc->button_select && !select_held && !dc->button_control && !(alarm && *alarm == 1))
        shown = (shown + 1) % 4;
    select_held = dc->button_select;
    if (p->fFTAlarmFlash == 1)
        shown = FT;
    alarm = alarm_of(p);
    if (dc->button_select && dc->button_control && (shown == FT || shown == ET))
        dial(p);

    unsigned char *upper = dc->digits, *lower = dc->digits + 4;
    if (show_celsius) {
        int celsius = (int)lround(fmax(-99, fmin(999, p->fCelsius)));
        upper[0] = celsius <= -10 ? MINUS : celsius >= 100 ? celsius / 100 : SPACE;
        upper[1] = celsius < 0 && celsius > -10 ? MINUS : abs(celsius) >= 10 ? abs(celsius) / 10 % 10 : SPACE;
        upper[2] = abs(celsius) % 10;
        upper[3] = LETTER('C');
        dc->dot_value = 0;
    } else {
        int tenths = (int)lround(fmax(0, fmin(99.9, p->fVoltage)) * 10);
        upper[0] = tenths >= 100 ? tenths / 100 : SPACE;
        upper[1] = tenths / 10 % 10;
        upper[2] = tenths % 10;
        upper[3] = LETTER('V');
        dc->dot_value = 1;
    }

    if (shown == UT || shown == LT) {
        two_digits(lower, shown == UT ? p->fUTHours : p->fLTHours);
        two_digits(lower + 2, p->fUTMinutes);
    } else if (shown == FT) {
        duration(lower, p->fFTHours, p->fFTMinutes, p->fFTSeconds);
    } else {
        duration(lower, p->fETHours, p->fETMinutes, p->fETSeconds);
    }
    dc->dot_time = 1;
    if (alarm && *alarm == 1 && time(NULL) % 2) {
        memset(lower, SPACE, 4);
        dc->dot_time = 0;
    }
}

static char symbol(unsigned char code)
{
    return code < 10 ? '0' + code : code < 36 ? 'A' + code - 10 : code < SPACE ? "-|/"[code - MINUS] : ' ';
}

/* Line 0 is the upper display, line 1 the name of the time shown and the lower display; the
 * clock has nothing to show on lines 2 to 4. */
void dc_convert(tdc *dc, int *words)
{
    char text[2][12], upper[6], lower[6];
    const unsigned char *d = dc->digits;
    snprintf(upper, sizeof upper, "%c%c%s%c%c", symbol(d[0]), symbol(d[1]), dc->dot_value ? "." : "", symbol(d[2]), symbol(d[3]));
    snprintf(lower, sizeof lower, "%c%c%c%c%c", symbol(d[4]), symbol(d[5]), dc->dot_time ? ':' : ' ', symbol(d[6]), symbol(d[7]));
    snprintf(text[0], sizeof text[0], "%11s", upper);
    snprintf(text[1], sizeof text[1], "%s%9s", names[shown], lower);
    memset(words, 0, 55 * sizeof *words);
    for (int i = 0; i < 22; i++)
        words[i] = text[i / 11][i % 11] & 0x7F;
}
