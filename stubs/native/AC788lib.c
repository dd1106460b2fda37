/* AC788lib: stands in for AC788lib.dll, the A/C service unit's I/O board, printer and protection
 * library that AC788app and updAC788 call (eac_*, eacPrn*, BT_*, SoftwareProtection, I007crypt).
 *
 * It simulates the machine: a refrigerant tank on a scale, the oil-in, oil-out and dye bottles on
 * their scales, the pressures and temperatures, and the vehicle connected to the hoses. A worker
 * thread (eac_SetupMainThread) runs the procedure that eac_GoProcedure starts as a small script
 * (see PROCS below): it posts MSG_AC_EU_VALUE (WParam = IOMSG code, LParam = channel, phase, code
 * or result) through coredll's PostMessage to HWND_BROADCAST, writes each value into the memory the
 * app registered (eac_SetMemoryAdcVal/DatVal) before posting it, and takes the user's answers
 * (eac_SetValue AD_USER / AD_FLOATVALUEn) and the amounts the app writes into the data memory.
 * eac_Notify(KEYB, code) posts MSG_AC_EU_KEYB (WParam = code); eac_Notify(USER) is the STOP key.
 * IDLE (no procedure) posts nothing but IOMSG IDLE every <param> ms when param > 0.
 * A reading is the sensor's signal x (the physical quantity plus its drift) through the channel's
 * calibration: gain * x + zero; the memory's int holds the signal as ADC counts (x * 100 + 256).
 * The calibrations (TARATURE, TARATUREVELOCI, TARATURETEMPERATURA) set gain and zero from
 * references and rewrite AC788lib_gz.ini before their PROCEDURECOMPLETE.
 *
 * Files (a bare name is in the app folder NANDFlash/ac of the unit; paths are taken from $CE_ROOT,
 * else the current folder, which start.sh makes the unit):
 *  AC788lib_values.ini  settings and counters: one key per IOSETUPVAL name, before any section
 *                       (eac_GetData/SetData of every TYPEDATA but ADCVAL); [SIM] the simulated
 *                       machine, read at eac_ReadConfiguration and written back after each procedure:
 *     Tank (kg in the tank)  TankMax  TankReserve (kg never charged)  TankAir (bar of air in it)
 *     Vehicle (kg in the vehicle's A/C, what recovery takes out)  VehicleOil (g of oil that comes out
 *     with it)  VehicleLeak (1: the vehicle leaks, the leak test fails)  Evacuated (1: under vacuum)
 *     SeparatorOil (g waiting for the oil drain)  OilIn OilOut Dye (g in the bottles)  OilOutMax
 *     Ambient (C)  RecoveryRate ChargeRate (kg/s)  OilRate DyeRate (g/s)  FilterWarn (kg filtered
 *     before the filter warning)  ChargeDefault (kg)  FlushCycles (1..3)  ClockOffset (s, the RTC
 *     against the system clock)  SerialNumber (EEPROM 0..10)  ScaleDrift (g, the scales' zero
 *     drift; the tank scale's in kg / 1000)  TempDrift (C, the temperature probes')  TankWeight (kg,
 *     the empty tank on its scale)  Source (kg in the cylinder a tank refill takes from)
 *     FilterType (the first 4 hex digits of a filter serial this unit takes, as a number: 1928 =
 *     0788)  FilterSerial (the last 6 of the fitted filter's, as a number: a filter is new only
 *     when its serial differs)
 *     TimeScale: simulated seconds per real second (default 1; env AC788LIB_TIMESCALE overrides it,
 *     e.g. 60 makes a 2-minute vacuum last 2 s); ORARIO1SEC comes each simulated second, but at most
 *     10 times a real second (a page takes each in a DoEvents of the one before).
 *  AC788lib_gz.ini      calibration: "<ADCVAL name> = gain;zero" (eac_GetData/SetData TYPEDATA.ADCVAL);
 *                       written only when a calibration changes, since the app checksums it.
 *  printer.txt          (unit folder) what eacPrnPrint prints, a form feed after each job.
 * Env AC788LIB_TRACE=1 logs every message posted and every call answered to stderr. */
#define _GNU_SOURCE
#include <ctype.h>
#include <dlfcn.h>
#include <errno.h>
#include <math.h>
#include <pthread.h>
#include <stdarg.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/stat.h>
#include <time.h>
#include <locale.h>
#include <unistd.h>

/* ---- the app's codes (modIo.vb; same order, so the same values) ---- */
enum { M_ADC = 1, M_DAT, M_IDLE, M_SEC, M_INTERVAL, M_START, M_PHASE, M_COMPLETE, M_ERROR, M_WARNING };
enum { P_IDLE, P_SERVICE, P_STANDBY, P_RECUPERO, P_TARATURE, P_SCARICOOLIO, P_AIRPURGE, P_VACUUM,
       P_CHARGE, P_REPLACEFILTER, P_TANKREFILL, P_FLUSH, P_TARATUREVELOCI, P_CHANGEVACUUMOIL,
       P_TESTPRESSIONI, P_SCARICOOLIOMANUALE, P_TESTELIO, P_AUTOMATIC, P_TARATURETEMPERATURA,
       P_TESTIN, P_COLLAUDO, P_TANKFILL, P_SETTANK_TARE, P_CAL_UL, P_CALIBRATION_CHECK, P_HOSEFLUSH,
       P_CHPTEST };
enum { F_CHKFILTER = 1, F_CHKPRESSURE, F_CALL_VACUUM, F_CLEARING, F_RECUPERO, F_RECUPERO_VUOTO,
       F_FINAL_CLEARING = 10, F_DRAIN_OIL, F_DRAIN_OIL_CHKBOTT, F_AIRPURGE_DELAY, F_AIRPURGE,
       F_VUOTO_CHECKOIL = 21, F_VUOTO_CHECK_PRESSURE, F_VUOTO_TIME, F_VUOTO_LEAK, F_VUOTO_START,
       F_CARICA_IN_KG = 29, F_CARICA_OLIO, F_CARICA_OLIO_CHARGE, F_CARICA_TRACC = 33,
       F_CARICA_TRACC_CHARGE, F_CARICA_REFRIG = 36, F_CARICA_AIRPURGE, F_CARICA_ISV, F_CARICA_HOSE_COMP,
       F_FLUSH_HELP = 50, F_FLUSH_CHECK_PRESSURE, F_AUTO_ENTER = 65, F_AUTO_START,
       F_HOSE_EQUAL = 40, F_HOSE_CLEAR, F_FILTER_CLEAR = 44, F_FILTER_SERIAL, F_TREFILL_INPUT,
       F_TREFILL_RUN, F_TREFILL_CLEARING, F_TREFILL_PRESSURE, F_VOIL_TIME = 52, F_VOIL_START,
       F_VOIL_CLEARING, F_VOIL_DRAIN, F_VOIL_FILLPUMP, F_PT_MSG1, F_PT_MSG2, F_PT_MSG3, F_PT_TEST,
       F_HE_MSG1, F_HE_TEST, F_HE_HP, F_DRAIN_MANUAL, F_CT_VAC_ENTER = 68, F_CT_VAC, F_CT_LEAK,
       F_CT_CIRCUIT, F_CT_CHARGE, F_TARE_START, F_TARE_INPUT,
       F_HOSEFLUSH = 79, F_HOSEFLUSH_TIME, F_CHP_START };
enum { E_FILTER = 1, E_LOW_PRESSURE, E_OIL_BOTTLE, E_DRAINOIL, E_VAC_OIL, E_VAC_HIGHPRESSURE = 7,
       E_VAC_LEAKREQUEST, E_VAC_FAIL = 10, E_VAC_LEAKFAIL, E_REFRIG_LOW, E_OIL_LOW = 14,
       E_DYE_LOW = 18, E_FLUSH_FULL = 28, E_FLUSH_NO_REFRIG, E_HOSE_HS = 24, E_HOSE_LS,
       E_HOSE_END = 27, E_FILTER_LIFE = 30, E_FILTER_REPLACE, E_FILTER_SERIAL, E_TARE_AUTO = 40,
       E_TARE_EMPTY, E_TANKFULL = 46, E_SOURCE_EMPTY = 48, E_HP = 53, E_PAUSE, E_CHP_TIMEOUT = 60 };
#define B_OK 0x10000
#define B_ESC 0x20000
enum { PC_OK = 1, PC_ABORT, PC_ABORT_HP };
enum { A_ADUSER, A_FLOAT1 };                         /* IOTODLL */
enum { N_KEYB = 1, N_IODIG, N_USER, N_WRITEFILE };   /* IONOTIFY */
enum { U_BUZZEROFF, U_BUZZERON, U_LCDOFF, U_LCDON, U_READEEPROMB, U_WRITEEEPROMB, U_GETDATE, U_GETTIME,
       U_SETDATE, U_SETTIME, U_ADCCALIBRATION, U_OUTIODIG, U_GETVERSION, U_RESET, U_GETALLIODIG,
       U_READADC, U_GW_GETINFOCPU, U_BEEP, U_BEEP_ERR, U_CLOSE, U_STRINGTODISPLAY, U_MSGDISPLAY_ON,
       U_START_PROGRESSBAR, U_UNIONEON, U_UNIONEOFF, U_ABORTIOPROC, U_HOLES, U_TIGRE_RELE, U_U15_DIG };
       /* (the app's other names are these: SERNUM, IOSERIAL_READ, READ_EEPROM = READEEPROMB ...) */
enum { T_ADCVAL = 1 };                               /* TYPEDATA: the others index IOSETUPVAL */
static const char *SETUP[] = { "fCompressorRunTime", "fVacuumRunTime", "fVacuumOilTime", "fFilterWeight",
    "fTankTare", "fOilInTare", "fOilOutTare", "fDyeTare", "fChargedOilPag", "fChargedOilPoe", "fChargedRefr",
    "fChargedDye", "fTimeVacuum", "fTimeMaxOil", "fTimeLeakTest", "fDrainOil_OilOut_min",
    "fDrainOil_OilOut_max", "fCharge_OilIn_min", "fCharge_Dye_min", "fFlush_Charge_Refr", "fAdjustFill",
    "fPumpCapacity", "fRefrigerantWeightLimit", "cHoseCompValue", "cHoseCompValue2", "bNoLoadCellOilOut",
    "bNoLoadCellDye", "bNoLoadCellOilIn", "bEnablePagPoe", "fRefrigerant_Recovered",
    "fRefrigerant_Filtered", "fRefrigerant_Charged", "fRefrigerant_Replenished", "bAsanetFile",
    "fCompressorHpCycleTestCounter", "bWIFIMenu", "bCOREMenu", "bTecDoc" };
enum { S_COMPTIME, S_VACTIME, S_VACOILTIME, S_FILTER, S_TANKTARE, S_OILINTARE, S_OILOUTTARE, S_DYETARE,
       S_CHG_OILPAG, S_CHG_OILPOE, S_CHG_REFR, S_CHG_DYE, S_TIMEVACUUM, S_TIMEMAXOIL, S_TIMELEAK,
       S_FLUSH_REFR = 19, S_PUMPCAP = 21, S_REFR_LIMIT = 22, S_RECOVERED = 29, S_FILTERED, S_CHARGED, S_REPLENISHED, NSETUP = 38 };
static const float SETUP_DEF[NSETUP] = { [S_TIMEVACUUM] = 20, [S_TIMEMAXOIL] = 6000, [S_FLUSH_REFR] = 0.5f,
    [21] = 600, [S_REFR_LIMIT] = 10 };
enum { C_B1, C_B2, C_B3, C_B4, C_P1, C_P2, C_P3, C_T1 = 9, C_T3 = 11, NADC = 12, NDAT = 10 };

/* Names the pages give these codes (wRecupero ERRORS/ERRWARNMSG, wCarica IOVAL, wVacuum TDAT,
 * wHoseFlush MSG): */
#define ERR_RFFULL E_TANKFULL          /* ERRORS.ERROR_RFFULL */
#define ERR_ABORT_USER PC_ABORT        /* ERRORS.ERROR_ABORT_USER: a recovery's abort result */
#define W_PAUSA_RECUPERO E_PAUSE       /* ERRWARNMSG.PAUSA_RECUPERO */
#define HF_CONNECT 55                  /* MSG.Connect_both_service_hoses (EWID.HOSEFLUSH_CONNECT_HOSES) */
#define HF_DISCONNECT 57               /* MSG.Disconnect_both_service_hoses_from_storage_ports */
#define HF_TO_VEHICLE 58               /* MSG.Connect_both_service_hoses_to_vehicle */
/* Data memory slots of the charge and automatic entry (IOVAL; TDAT.DAT1 = 0). */
enum { IV_REF, IV_OIL, IV_DYE, IV_MODE, IV_VAC, IV_POE, IV_REFLIM, IV_OILLIM, IV_DYELIM };

/* ---- state ---- */
typedef struct { int32_t a; float s; } ioval;
static struct {
    pthread_mutex_t mu;
    pthread_cond_t cv;
    pthread_t th;
    int thread_on, quit, run;          /* worker started, asked to end, PilotaThread */
    unsigned req_seq, run_seq;         /* GoProcedure requests and the one running */
    int req_proc, req_param, cur;      /* requested procedure, its parameter, the running one */
    unsigned ans_seq, phase_seq;       /* AD_USER answers; their count when the phase began */
    int answer, stops;                 /* last AD_USER, STOP presses not yet taken */
    float fval[5];                     /* AD_FLOATVALUE1..4 */
    unsigned fval_seq, fval_seen;      /* AD_FLOATVALUEn given; their count when the procedure began */
    unsigned watch;                    /* SERVICE: the channels whose readings are posted */
    int halt;                          /* ABORTIOPROC: the running flow stopped */
    ioval *adcp[NADC], *datp[NDAT];    /* the app's memory */
    uintptr_t hdr[2][2];               /* the words before each registered array, to tell it moved */
    int stale[2];
    float adc[NADC], dat[NDAT], adc_sent[NADC];
    int dat_dirty[NDAT], post_adc, ticks;
    double elapsed;                    /* simulated seconds of the current phase */
    double clock;                      /* simulated time towards the next ORARIO1SEC */
    char text[128];                    /* eac_GetString: the current phase */
    unsigned dig;                      /* digital outputs */
    float setup[NSETUP], gain[NADC], zero[NADC];
    uint32_t msg_value, msg_keyb;
    intptr_t (*post)(intptr_t, uint32_t, intptr_t, intptr_t);
    int trace, prn_cp, buzzer, lcd;
    char **prn; int nprn;
    unsigned char eeprom[1024];
    struct { int on, mode; float ref, vac, oil, dye, poe; } autom;
} g = { PTHREAD_MUTEX_INITIALIZER, PTHREAD_COND_INITIALIZER, .run = 1 };
static struct {
    double tank, tank_max, tank_reserve, tank_air, vehicle, vehicle_oil, sep_oil, oil_in, oil_out,
        oil_out_max, dye, ambient, rec_rate, chg_rate, oil_rate, dye_rate, filter_warn, charge_default,
        flush_cycles, clock_offset, scale, scale_drift, temp_drift, tank_weight, source, filter_type,
        filter_serial;
    int vehicle_leak, evacuated;
    char serial[40];
} S;
static const struct { const char *key; double *v; double def; } SIMKEYS[] = {
    { "Tank", &S.tank, 10 }, { "TankMax", &S.tank_max, 18 }, { "TankReserve", &S.tank_reserve, 0.5 },
    { "TankAir", &S.tank_air, 0.3 }, { "Vehicle", &S.vehicle, 0.6 }, { "VehicleOil", &S.vehicle_oil, 12 },
    { "SeparatorOil", &S.sep_oil, 0 }, { "OilIn", &S.oil_in, 250 }, { "OilOut", &S.oil_out, 0 },
    { "OilOutMax", &S.oil_out_max, 250 }, { "Dye", &S.dye, 100 }, { "Ambient", &S.ambient, 20 },
    { "RecoveryRate", &S.rec_rate, 0.01 }, { "ChargeRate", &S.chg_rate, 0.02 }, { "OilRate", &S.oil_rate, 1 },
    { "DyeRate", &S.dye_rate, 0.5 }, { "FilterWarn", &S.filter_warn, 150 },
    { "ChargeDefault", &S.charge_default, 0.5 }, { "FlushCycles", &S.flush_cycles, 3 },
    { "ClockOffset", &S.clock_offset, 0 }, { "TimeScale", &S.scale, 1 }, { "ScaleDrift", &S.scale_drift, 0 },
    { "TempDrift", &S.temp_drift, 0 }, { "TankWeight", &S.tank_weight, 0 }, { "Source", &S.source, 10 },
    { "FilterType", &S.filter_type, 1928 }, { "FilterSerial", &S.filter_serial, 0 } };
#define NSIM (sizeof SIMKEYS / sizeof *SIMKEYS)
static pthread_mutex_t fmu = PTHREAD_MUTEX_INITIALIZER;  /* the ini files */

static void trace(const char *f, ...)
{
    va_list a;
    if (!g.trace) return;
    va_start(a, f);
    fprintf(stderr, "AC788lib: ");
    vfprintf(stderr, f, a);
    fputc('\n', stderr);
    va_end(a);
}

/* ---- files ---- */

/* A path the app gives (CE style, or a bare name of the app folder) as a path in the unit. */
static void unit_path(const char *name, char *out, size_t n)
{
    const char *root = getenv("CE_ROOT");
    char p[1024];
    size_t i;
    snprintf(p, sizeof p, "%s%s", strpbrk(name, "\\/") ? "" : "NANDFlash/ac/", name);
    for (i = 0; p[i]; i++) if (p[i] == '\\') p[i] = '/';
    snprintf(out, n, "%s/%s", root && *root ? root : ".", p[0] == '/' ? p + 1 : p);
}

typedef struct { char **l; int n; } lines;
static void lines_free(lines *L) { for (int i = 0; i < L->n; i++) free(L->l[i]); free(L->l); L->l = NULL; L->n = 0; }
static void lines_ins(lines *L, int at, const char *s)
{
    L->l = realloc(L->l, (L->n + 1) * sizeof *L->l);
    memmove(L->l + at + 1, L->l + at, (L->n - at) * sizeof *L->l);
    L->l[at] = strdup(s);
    L->n++;
}
static int ini_load(const char *path, lines *L)
{
    FILE *f = fopen(path, "rb");
    char *s = NULL;
    size_t cap = 0;
    ssize_t k;
    L->l = NULL; L->n = 0;
    if (!f) return -1;
    while ((k = getline(&s, &cap, f)) >= 0) {
        while (k > 0 && (s[k - 1] == '\n' || s[k - 1] == '\r')) s[--k] = 0;
        lines_ins(L, L->n, s);
    }
    free(s);
    fclose(f);
    return 0;
}
static int ini_save(const char *path, lines *L)
{
    char tmp[1200];
    FILE *f;
    snprintf(tmp, sizeof tmp, "%s.tmp", path);
    if (!(f = fopen(tmp, "wb"))) return -1;
    for (int i = 0; i < L->n; i++) fprintf(f, "%s\r\n", L->l[i]);
    if (fclose(f) || rename(tmp, path)) return -1;
    return 0;
}
static char *trim(char *s)
{
    char *e;
    while (isspace((unsigned char)*s)) s++;
    for (e = s + strlen(s); e > s && isspace((unsigned char)e[-1]); ) *--e = 0;
    return s;
}
static int is_header(const char *s, char *name, size_t n) /* "[name]" */
{
    char b[256], *t, *e;
    snprintf(b, sizeof b, "%s", s);
    t = trim(b);
    if (*t != '[' || !(e = strchr(t, ']'))) return 0;
    *e = 0;
    snprintf(name, n, "%s", trim(t + 1));
    return 1;
}
/* The line of key in section sec ("" or NULL: before any section), or -1; *end is where the section
 * ends (the place for a new key), -1 when the section is missing. */
static int ini_find(lines *L, const char *sec, const char *key, int *end)
{
    int in = !sec || !*sec, i;
    char name[256];
    *end = in ? 0 : -1;
    for (i = 0; i < L->n; i++) {
        if (is_header(L->l[i], name, sizeof name)) {
            if (in) break;
            in = sec && *sec && !strcasecmp(name, sec);
            if (in) *end = i + 1;
            continue;
        }
        if (!in) continue;
        if (*L->l[i]) *end = i + 1;
        char b[512], *eq;
        snprintf(b, sizeof b, "%s", L->l[i]);
        if ((eq = strchr(b, '=')) && eq > b) {
            *eq = 0;
            if (!strcasecmp(trim(b), key)) return i;
        }
    }
    return -1;
}
static int ini_get(const char *file, const char *sec, const char *key, char *out, size_t n)
{
    char path[1100];
    lines L;
    int i, end, ok = 0;
    unit_path(file, path, sizeof path);
    pthread_mutex_lock(&fmu);
    if (!ini_load(path, &L) && (i = ini_find(&L, sec, key, &end)) >= 0) {
        snprintf(out, n, "%s", trim(strchr(L.l[i], '=') + 1));
        ok = 1;
    }
    lines_free(&L);
    pthread_mutex_unlock(&fmu);
    return ok;
}
static int ini_set(const char *file, const char *sec, const char *key, const char *val)
{
    char path[1100], line[1024];
    lines L;
    int i, end, r;
    unit_path(file, path, sizeof path);
    snprintf(line, sizeof line, "%s = %s", key, val);
    pthread_mutex_lock(&fmu);
    ini_load(path, &L);
    if ((i = ini_find(&L, sec, key, &end)) >= 0) {
        free(L.l[i]);
        L.l[i] = strdup(line);
    } else {
        if (end < 0) {
            char h[300];
            snprintf(h, sizeof h, "[%s]", sec);
            end = L.n;
            lines_ins(&L, end++, h);
        }
        lines_ins(&L, end, line);
    }
    r = ini_save(path, &L);
    lines_free(&L);
    pthread_mutex_unlock(&fmu);
    return r == 0;
}
/* Numbers are written with '.', whatever the process locale; a ',' written by the app reads too. */
static locale_t cloc;
static double num(char *b, double def)
{
    char *e, *c;
    double v;
    locale_t old = uselocale(cloc);
    if ((c = strchr(b, ','))) *c = '.';
    v = strtod(b, &e);
    uselocale(old);
    return e == b ? def : v;
}
static double ini_num(const char *file, const char *sec, const char *key, double def)
{
    char b[256];
    return ini_get(file, sec, key, b, sizeof b) ? num(b, def) : def;
}
static void ini_setnum(const char *file, const char *sec, const char *key, double v)
{
    char b[64];
    locale_t old = uselocale(cloc);
    snprintf(b, sizeof b, "%.3f", v);
    uselocale(old);
    ini_set(file, sec, key, b);
}

#define VALUES "AC788lib_values.ini"
#define GZ "AC788lib_gz.ini"

/* A key of AC788lib_values.ini given as an IOSETUPVAL number ("25") is kept under its name. */
static const char *values_key(const char *file, const char *sec, const char *key)
{
    char *e;
    long i;
    const char *b = strrchr(file, '\\') ? strrchr(file, '\\') + 1 : strrchr(file, '/') ? strrchr(file, '/') + 1 : file;
    if (strcasecmp(b, VALUES) || (sec && *sec) || !*key) return key;
    i = strtol(key, &e, 10);
    return !*e && i >= 0 && i < NSETUP ? SETUP[i] : key;
}

static void save_setup(int i) { ini_setnum(VALUES, NULL, SETUP[i], g.setup[i]); }
static void save_sim(void)
{
    for (size_t i = 0; i < NSIM; i++) if (SIMKEYS[i].v != &S.scale) ini_setnum(VALUES, "SIM", SIMKEYS[i].key, *SIMKEYS[i].v);
    ini_set(VALUES, "SIM", "VehicleLeak", S.vehicle_leak ? "1" : "0");
    ini_set(VALUES, "SIM", "Evacuated", S.evacuated ? "1" : "0");
}
/* AC788lib_gz.ini: "<ADCVAL name> = gain;zero" per channel (the app merges these keys by name). */
static const char *ADCNAME[NADC] = { "B1_REFRIGERANTE", "B2_OLIOIN", "B3_OLIOOUT", "B4_TRACCIANTE", "P1_LP",
    "P2_SEPARATORE", "P3_BOMBOLA", "P4_none", "P5_none", "T1_EXT", "T2_none", "T3_BOMBOLA" };
static void save_gz(void)
{
    char b[64];
    locale_t old = uselocale(cloc);
    for (int i = 0; i < NADC; i++) {
        snprintf(b, sizeof b, "%.6f;%.6f", g.gain[i], g.zero[i]);
        ini_set(GZ, NULL, ADCNAME[i], b);
    }
    uselocale(old);
}

/* The simulated machine from [SIM] (read again as each procedure starts, so it can be edited). */
static void load_sim(void)
{
    char b[64];
    for (size_t i = 0; i < NSIM; i++) {
        if (!ini_get(VALUES, "SIM", SIMKEYS[i].key, b, sizeof b)) ini_setnum(VALUES, "SIM", SIMKEYS[i].key, SIMKEYS[i].def);
        *SIMKEYS[i].v = ini_num(VALUES, "SIM", SIMKEYS[i].key, SIMKEYS[i].def);
    }
    if (!ini_get(VALUES, "SIM", "VehicleLeak", b, sizeof b)) ini_set(VALUES, "SIM", "VehicleLeak", "0");
    if (!ini_get(VALUES, "SIM", "Evacuated", b, sizeof b)) ini_set(VALUES, "SIM", "Evacuated", "0");
    if (!ini_get(VALUES, "SIM", "SerialNumber", S.serial, sizeof S.serial)) ini_set(VALUES, "SIM", "SerialNumber", strcpy(S.serial, "AC788000001"));
    S.vehicle_leak = ini_num(VALUES, "SIM", "VehicleLeak", 0) != 0;
    S.evacuated = ini_num(VALUES, "SIM", "Evacuated", 0) != 0;
    if (getenv("AC788LIB_TIMESCALE")) S.scale = atof(getenv("AC788LIB_TIMESCALE"));
    if (S.scale <= 0) S.scale = 1;
    if (S.flush_cycles < 1) S.flush_cycles = 1;
    if (S.flush_cycles > 3) S.flush_cycles = 3;
}

/* Reads both ini files, first writing the defaults of what they lack. */
static void read_config(void)
{
    char path[1100], b[64], *z;
    struct stat st;
    unit_path(GZ, path, sizeof path);
    if (stat(path, &st)) {
        for (int i = 0; i < NADC; i++) g.gain[i] = 1, g.zero[i] = 0;
        save_gz();
    }
    for (int i = 0; i < NADC; i++) {
        g.gain[i] = 1, g.zero[i] = 0;
        if (!ini_get(GZ, NULL, ADCNAME[i], b, sizeof b)) continue;
        if ((z = strchr(b, ';'))) *z++ = 0, g.zero[i] = num(z, 0);
        g.gain[i] = num(b, 1);
    }
    for (int i = 0; i < NSETUP; i++) {
        if (!ini_get(VALUES, NULL, SETUP[i], b, sizeof b)) ini_setnum(VALUES, NULL, SETUP[i], SETUP_DEF[i]);
        g.setup[i] = ini_num(VALUES, NULL, SETUP[i], SETUP_DEF[i]);
    }
    load_sim();
}

/* ---- messages and the app's memory ---- */

static void init_post(void)
{
    void *h;
    uint32_t (*reg)(const char *);
    if (g.post) return;
    g.trace = getenv("AC788LIB_TRACE") && *getenv("AC788LIB_TRACE") == '1';
    if (!(h = dlopen("libcoredll.so", RTLD_NOW)) || !(reg = (uint32_t (*)(const char *))dlsym(h, "RegisterWindowMessage"))) {
        fprintf(stderr, "AC788lib: no libcoredll.so (%s): messages are not sent\n", dlerror());
        return;
    }
    g.msg_value = reg("MSG_AC_EU_VALUE");
    g.msg_keyb = reg("MSG_AC_EU_KEYB");
    g.post = (intptr_t (*)(intptr_t, uint32_t, intptr_t, intptr_t))dlsym(h, "PostMessage");
}
static void post(uint32_t msg, int w, int l)
{
    trace("post %s %d %d", msg == g.msg_keyb ? "KEYB" : "VALUE", w, l);
    if (g.post) g.post(0xFFFF, msg, w, l);
}
static void outputs(unsigned d) { if (d != g.dig) trace("outputs %#x", d); g.dig = d; }

/* Under Mono an array moved by the collector leaves its old place, which no longer holds the words
 * that stood before its first element at registration: then the pointers are dropped. */
static int mem_ok(int k)
{
    ioval *p = k ? g.datp[0] : g.adcp[0];
    if (!p || g.stale[k]) return 0;
    if (g.hdr[k][0] && (((uintptr_t *)p)[-4] & ~(uintptr_t)7) == g.hdr[k][0] && ((uintptr_t *)p)[-1] == g.hdr[k][1]) return 1;
    if (!g.hdr[k][0]) return 1; /* not a Mono array (a plain C caller): kept */
    g.stale[k] = 1;
    fprintf(stderr, "AC788lib: the %s memory has moved (not pinned): values are no longer written there\n", k ? "data" : "ADC");
    return 0;
}
static int set_memory(ioval *p, int id, int k)
{
    ioval **v = k ? g.datp : g.adcp;
    int n = k ? NDAT : NADC;
    if (id < 0 || id >= n || !p) return 1;
    v[id] = p;
    g.stale[k] = 0;
    if (id == n - 1) { /* all registered: remember the array's header when they are one Mono vector */
        int one = 1;
        for (int i = 1; i < n; i++) one &= v[i] == v[0] + i;
        g.hdr[k][0] = g.hdr[k][1] = 0;
        if (one && ((uintptr_t *)v[0])[-1] == (uintptr_t)n && ((uintptr_t *)v[0])[-2] == 0) {
            g.hdr[k][0] = ((uintptr_t *)v[0])[-4] & ~(uintptr_t)7;
            g.hdr[k][1] = n;
        }
    }
    return 0;
}
static float adc_x[NADC];  /* the sensors' signals */
static int counts(int i) { return (int)fmax(1, fmin(65535, lround(adc_x[i] * 100) + 256)); }
static void set_adc(int i, float v)
{
    g.adc[i] = v;
    if (g.adcp[i] && mem_ok(0)) g.adcp[i]->a = counts(i), g.adcp[i]->s = v;
}
static void set_dat(int i, float v)
{
    g.dat[i] = v;
    if (g.datp[i] && mem_ok(1)) g.datp[i]->a = 0, g.datp[i]->s = v;
}
static float get_dat(int i) { return g.datp[i] && mem_ok(1) ? g.datp[i]->s : g.dat[i]; }
static void val(int slot, float v) { set_dat(slot, v); g.dat_dirty[slot] = 1; } /* posted by the next tick */
static void flush_dat(void)
{
    for (int i = 0; i < NDAT; i++) if (g.dat_dirty[i]) g.dat_dirty[i] = 0, post(g.msg_value, M_DAT, i);
}
static void send(int w, int l) { flush_dat(); post(g.msg_value, w, l); }

/* ---- the simulated machine ---- */

static double psat(double t) { return exp(10.879 - 2678 / (t + 273.15)) - 1.013; } /* R134a, bar gauge */
static double vehicle_pressure(void)
{
    if (S.vehicle > 0.05) return psat(S.ambient) * (S.vehicle > 0.3 ? 1 : S.vehicle / 0.3);
    return S.evacuated ? -0.98 : 0;
}
static double drift(int i) { return i == C_B1 ? S.scale_drift / 1000 : i <= C_B4 ? S.scale_drift : i == C_T1 || i == C_T3 ? S.temp_drift : 0; }
static void sensors(void)
{
    float v[NADC] = { 0 };
    v[C_B1] = S.tank_weight + S.tank;
    v[C_B2] = g.setup[S_OILINTARE] + S.oil_in;
    v[C_B3] = g.setup[S_OILOUTTARE] + S.oil_out;
    v[C_B4] = g.setup[S_DYETARE] + S.dye;
    v[C_P1] = vehicle_pressure();
    v[C_P2] = g.cur == P_RECUPERO ? v[C_P1] : 0;
    v[C_P3] = S.tank > 0.2 ? psat(S.ambient) + S.tank_air : S.tank_air;
    v[C_T1] = v[C_T3] = S.ambient;
    for (int i = 0; i < NADC; i++) {
        adc_x[i] = v[i] + drift(i);
        set_adc(i, adc_x[i] * g.gain[i] + g.zero[i]);
        if (g.post_adc && fabsf(v[i] - g.adc_sent[i]) >= (i <= C_B1 ? 0.005f : 0.05f) && g.ticks % 10 == 0)
            g.adc_sent[i] = v[i], post(g.msg_value, M_ADC, i);
    }
}

/* ---- the engine: what the procedure scripts are made of ---- */

struct proc { int code; int (*fn)(int param); int pause; int abort_code; int post_adc; };
static const struct proc *cur_proc;
#define TICK_MS 100
enum { R_CANCEL = -1, R_ABORT = -2, R_HP = -3, R_QUIET = -4 };
#define DO(x) do { int r_ = (x); if (r_ < 0) return r_; } while (0)

/* One tick (TICK_MS) of the machine: R_CANCEL when another procedure was asked for, 1 when STOP
 * was pressed, else 0. Each simulated second (at most once a tick) it posts ORARIO1SEC (LParam:
 * seconds of the phase). */
static int tick_(int advance)
{
    struct timespec t;
    int cancel, stop;
    clock_gettime(CLOCK_REALTIME, &t);
    t.tv_nsec += TICK_MS * 1000000L;
    if (t.tv_nsec >= 1000000000L) t.tv_sec++, t.tv_nsec -= 1000000000L;
    pthread_mutex_lock(&g.mu);
    while (!g.quit && g.req_seq == g.run_seq && pthread_cond_timedwait(&g.cv, &g.mu, &t) != ETIMEDOUT) ;
    while (!g.quit && g.req_seq == g.run_seq && !g.run) pthread_cond_wait(&g.cv, &g.mu);
    cancel = g.quit || g.req_seq != g.run_seq;
    stop = g.stops > 1 ? 2 : g.stops; /* 2: abort at once */
    g.stops = 0;
    pthread_mutex_unlock(&g.mu);
    if (cancel) return R_CANCEL;
    if (advance) g.elapsed += TICK_MS / 1000.0 * S.scale;
    ++g.ticks;
    if ((g.clock += TICK_MS / 1000.0 * S.scale) > 1 - 1e-9) { /* each simulated second, at most once a tick: */
        g.clock = g.clock > 2 ? 0 : g.clock - 1;             /* a page handles one in a DoEvents of the one before */
        if (g.cur != P_IDLE) send(M_SEC, (int)g.elapsed);
    }
    if (g.ticks % 3 == 0) flush_dat();
    sensors();
    return stop;
}
/* Posts _WARNING/_ERROR code with its buttons (type 0: posts nothing) and waits for the user's
 * AD_USER answer; a STOP meanwhile aborts. */
static int ask(int type, int code, int buttons)
{
    unsigned seq;
    int r;
    pthread_mutex_lock(&g.mu);
    seq = type ? g.ans_seq : g.phase_seq; /* type 0: the answer to the phase itself */
    pthread_mutex_unlock(&g.mu);
    if (type) send(type, code | buttons);
    for (;;) {
        if ((r = tick_(0)) < 0) return r;
        if (r) return R_ABORT;
        if (g.ans_seq != seq) return g.answer;
    }
}
/* A tick of a running phase. STOP aborts; where the procedure's page knows the pause, the first
 * STOP pauses it (warning pause|OK|Esc): OK goes on, Esc or another STOP aborts. */
static int tick(void)
{
    int r = tick_(1);
    if (r <= 0) return r;
    if (!cur_proc->pause || r == 2) return R_ABORT;
    r = ask(M_WARNING, cur_proc->pause, B_OK | B_ESC);
    return r < 0 ? r : r == 1 ? 0 : R_ABORT;
}
static void phase(int fsid, const char *text)
{
    flush_dat();
    snprintf(g.text, sizeof g.text, "F%02d %s", fsid & 0xFFFF, text); /* fsid | B_OK|B_ESC: buttons shown */
    g.elapsed = 0;
    trace("phase %s", g.text);
    pthread_mutex_lock(&g.mu);
    g.phase_seq = g.ans_seq;
    pthread_mutex_unlock(&g.mu);
    send(M_PHASE, fsid);
}
/* Runs the current phase for `seconds` of simulated time; step (if any) moves the machine on by
 * dt and returns 1 when the phase is over sooner. With esc_ends an Esc (AD_USER 2) ends it. */
static int run(double seconds, int (*step)(double dt), int esc_ends)
{
    unsigned seq = g.ans_seq;
    if (seconds < 1e8) send(M_INTERVAL, (int)ceil(seconds));
    while (g.elapsed < seconds) {
        double before = g.elapsed;
        DO(tick());
        if (step && step(g.elapsed - before)) break;
        if (esc_ends && g.ans_seq != seq && g.answer == 2) break;
    }
    flush_dat();
    return 0;
}
static void save_setups(const int *v, int n) { for (int i = 0; i < n; i++) save_setup(v[i]); }

/* ---- the procedures ----
 * Each is a script: int p_x(int param) runs the phases its page waits for, with
 *   phase(FSID, text)           FASE_START (set the data memory the page reads first),
 *   run(seconds, step, esc)     the phase's simulated time; step(dt) moves the machine on,
 *   val(slot, v)                a value in the data memory, posted as DATVALUECHANGED,
 *   ask(M_WARNING/M_ERROR, code, B_OK|B_ESC)  a message and the user's AD_USER answer
 *                               (ask(0, 0, 0): the answer to the phase itself),
 * wraps each in DO() (a STOP or another procedure ends the script), and returns PC_OK (or R_ABORT,
 * R_QUIET: no PROCEDURECOMPLETE). A new procedure is such a function and a line in PROCS. */

static int p_idle(int param) /* no procedure: nothing is posted but IDLE every param ms (if > 0) */
{
    for (int ms = 0;;) {
        DO(tick_(0));
        if (param > 0 && (ms += TICK_MS) >= param) ms = 0, post(g.msg_value, M_IDLE, 0);
    }
}

static int step_purge(double dt) { S.tank_air = fmax(0.05, S.tank_air - 0.02 * dt); return 0; }
static int p_standby(int param)
{
    g.autom.on = 0;
    for (int i = 0; i < NADC; i++) g.adc_sent[i] = -1e9;
    g.ticks = 9; /* the first tick posts every value */
    for (;;) DO(tick());
}

/* Service (IOPRM): 0 the readings of the channels the page picks (AD_FLOATVALUE1 = channel, again:
 * off) each second; 3 the manual air purge (output 14 opens the tank's purge valve; slot 0 the
 * pressure the law allows, the refrigerant's at the tank's temperature); else the start-up check. */
static int p_service(int param)
{
    static const struct { int ch; float lo, hi; int elo, ehi; } chk[] = {
        { C_P3, -1, 25, 34, 35 }, { C_P1, -1, 20, 36, 37 }, { C_P2, -1, 20, 38, 39 } };
    g.watch = 0; /* eac_SetValue toggles it */
    for (int sec = 0; param == 0 || param == 3; ) {
        double t = g.elapsed;
        if (tick_(1) < 0) return R_CANCEL;
        if (param == 3) {
            if (g.dig & 1u << 14) step_purge(g.elapsed - t);
            val(0, psat(g.adc[C_T3]));
        }
        for (int i = 0; (int)g.elapsed != sec && i < NADC; i++) if (g.watch & 1u << i) post(g.msg_value, M_ADC, i);
        sec = (int)g.elapsed;
    }
    sensors();
    for (size_t i = 0; i < sizeof chk / sizeof *chk; i++) {
        float v = g.adc[chk[i].ch];
        if (v < chk[i].lo || v > chk[i].hi) DO(ask(M_WARNING, v < chk[i].lo ? chk[i].elo : chk[i].ehi, B_OK));
    }
    return PC_OK;
}

/* Recovery: the vehicle's refrigerant into the tank at RecoveryRate; the oil that comes with it
 * waits in the separator for the oil drain. */
static double rec_kg;
static int rec_full;
static int step_recover(double dt)
{
    double d = fmin(S.rec_rate * dt, S.vehicle);
    if (S.tank + d > S.tank_max) rec_full = 1, d = fmax(0, S.tank_max - S.tank);
    S.vehicle -= d, S.tank += d, rec_kg += d;
    val(0, rec_kg);
    return S.vehicle <= 1e-6 || rec_full;
}
static int step_time0(double dt) { val(0, g.elapsed); return 0; }
static int step_time1(double dt) { val(1, g.elapsed); return 0; }
static int recover(double oil)
{
    static const int counters[] = { S_COMPTIME, S_FILTER, S_RECOVERED, S_FILTERED };
    int r;
    rec_kg = rec_full = 0;
    phase(F_CHKPRESSURE, "pressure check");
    DO(run(3, NULL, 0));
    if (S.vehicle <= 0.01 && (r = ask(M_WARNING, E_LOW_PRESSURE, B_OK | B_ESC)) != 1) {
        if (r != 3) return r < 0 ? r : R_ABORT;
        phase(F_CALL_VACUUM, "vacuum instead"); /* the user asked for a vacuum: the page goes there */
        return R_QUIET;
    }
    phase(F_CLEARING, "self-clearing");
    DO(run(5, NULL, 0));
    phase(F_RECUPERO, "recovery");
    val(0, 0);
    r = run(1e9, step_recover, 0);
    g.setup[S_FILTER] += rec_kg, g.setup[S_RECOVERED] += rec_kg, g.setup[S_FILTERED] += rec_kg;
    g.setup[S_COMPTIME] += rec_kg / S.rec_rate / 60;
    save_setups(counters, 4);
    DO(r);
    if (rec_full) {
        DO(ask(M_ERROR, ERR_RFFULL, B_OK));
        return R_ABORT;
    }
    S.sep_oil += oil;
    S.evacuated = 0;
    phase(F_RECUPERO_VUOTO, "residual recovery");
    val(1, 0);
    DO(run(60, step_time1, 1));
    phase(F_FINAL_CLEARING, "final clearing");
    val(0, rec_kg);
    DO(run(10, NULL, 1));
    return PC_OK;
}
static int p_recupero(int param)
{
    phase(F_CHKFILTER, "filter check");
    DO(run(1, NULL, 0));
    if (g.setup[S_FILTER] >= S.filter_warn) DO(ask(M_WARNING, E_FILTER, B_OK | B_ESC));
    return recover(S.vehicle > 0.01 ? S.vehicle_oil : 0);
}

static int p_scaricoolio(int param) /* oil drain: the separator's oil into the oil-out bottle */
{
    double oil = S.sep_oil;
    int r;
    phase(F_DRAIN_OIL_CHKBOTT, "oil drain");
    if (S.oil_out + oil > S.oil_out_max) {
        if ((r = ask(M_WARNING, E_OIL_BOTTLE, B_OK | B_ESC)) != 1) return r < 0 ? r : R_ABORT;
        S.oil_out = 0; /* emptied */
    }
    DO(run(20 + oil, NULL, 0));
    S.oil_out += oil, S.sep_oil = 0;
    val(1, oil);
    return PC_OK;
}

/* Vacuum of vac_min minutes, then the leak test of leak_min minutes; slot 0 ends with the leak
 * test's result (1 passed). */
static double vac_min, leak_min;
static int vacuum(void)
{
    static const int counters[] = { S_VACTIME, S_VACOILTIME };
    int r;
    phase(F_VUOTO_START, "vacuum");
    val(0, 0);
    DO(run(vac_min * 60, step_time0, 0));
    S.evacuated = 1;
    g.setup[S_VACTIME] += vac_min, g.setup[S_VACOILTIME] += vac_min;
    save_setups(counters, 2);
    if (leak_min > 0) {
        phase(F_VUOTO_LEAK, "leak test");
        DO(run(leak_min * 60, step_time0, 1));
        if (S.vehicle_leak) {
            S.evacuated = 0;
            set_dat(0, 0);
            if ((r = ask(M_ERROR, E_VAC_LEAKFAIL, B_OK | B_ESC)) != 1) return r < 0 ? r : R_ABORT;
            return PC_OK;
        }
    }
    set_dat(0, 1);
    return PC_OK;
}
static int p_vacuum(int param)
{
    int r;
    phase(F_VUOTO_CHECKOIL, "vacuum pump oil check");
    DO(run(1, NULL, 0));
    if (g.setup[S_VACOILTIME] >= g.setup[S_TIMEMAXOIL] && (r = ask(M_WARNING, E_VAC_OIL, B_OK | B_ESC)) != 1)
        return r < 0 ? r : R_ABORT;
    phase(F_VUOTO_CHECK_PRESSURE, "pressure check");
    DO(run(3, NULL, 0));
    if (vehicle_pressure() > 0.5) { /* refrigerant still in the vehicle */
        set_dat(0, vehicle_pressure());
        DO(ask(M_ERROR, E_VAC_HIGHPRESSURE, B_ESC));
        return R_ABORT;
    }
    leak_min = g.setup[S_TIMELEAK];
    if (g.autom.on) vac_min = g.autom.vac;
    else {
        set_dat(0, g.setup[S_TIMEVACUUM]); /* the values a page shows are there before its phase */
        phase(F_VUOTO_TIME, "vacuum time");
        if ((r = ask(0, 0, 0)) != 1 || g.fval[1] <= 0) return r < 0 ? r : R_ABORT;
        vac_min = g.fval[1];
        if (leak_min > 0 && (r = ask(M_WARNING, E_VAC_LEAKREQUEST, B_OK | B_ESC)) != 1) {
            if (r < 0) return r;
            leak_min = 0;
        }
    }
    return vacuum();
}

/* Charge: oil, dye, then refrigerant from the tank into the vehicle, what the user asked for. */
static struct { int mode; double ref, oil, dye, poe; } want;  /* kg, g, g, g */
static double done_ref, done_oil, done_dye, inj_target, *inj_bottle, inj_rate, *inj_done;
static int step_inject(double dt)
{
    double d = fmin(fmin(inj_rate * dt, inj_target - *inj_done), *inj_bottle);
    *inj_bottle -= d, *inj_done += d;
    val(0, *inj_done);
    return *inj_done >= inj_target - 1e-6 || *inj_bottle <= 0;
}
static int inject(double target, double *bottle, double rate, double *done, int f_check, int f_run, int e_low, const char *what)
{
    int r;
    if (target <= 0) return 0;
    phase(f_check, what);
    DO(run(2, NULL, 0));
    if (*bottle < target && (r = ask(M_WARNING, e_low, B_OK | B_ESC)) != 1) return r < 0 ? r : 0;
    inj_target = target, inj_bottle = bottle, inj_rate = rate, inj_done = done;
    phase(f_run, what);
    val(0, 0);
    return run(1e9, step_inject, 0);
}
static int step_charge(double dt)
{
    double d = fmax(0, fmin(fmin(S.chg_rate * dt, want.ref - done_ref), S.tank));
    S.tank -= d, S.vehicle += d, done_ref += d;
    S.evacuated = 0;
    val(0, done_ref);
    return done_ref >= want.ref - 1e-6;
}
static int charge(void)
{
    int r;
    if (want.ref > S.tank - S.tank_reserve) {
        DO(ask(M_WARNING, E_REFRIG_LOW, B_ESC));
        return R_ABORT;
    }
    DO(inject(want.oil, &S.oil_in, S.oil_rate, &done_oil, F_CARICA_OLIO, F_CARICA_OLIO_CHARGE, E_OIL_LOW, "oil injection"));
    DO(inject(want.poe, &S.dye, S.oil_rate, &done_oil, F_CARICA_OLIO, F_CARICA_OLIO_CHARGE, E_OIL_LOW, "POE oil injection"));
    DO(inject(want.dye, &S.dye, S.dye_rate, &done_dye, F_CARICA_TRACC, F_CARICA_TRACC_CHARGE, E_DYE_LOW, "dye injection"));
    phase(F_CARICA_ISV, "tank condition");
    DO(run(2, NULL, 0));
    phase(F_CARICA_REFRIG, "refrigerant charge");
    val(0, 0);
    r = run(1e9, step_charge, 0);
    g.setup[S_CHG_REFR] += done_ref, g.setup[S_CHARGED] += done_ref, g.setup[S_CHG_DYE] += done_dye;
    g.setup[want.poe > 0 ? S_CHG_OILPOE : S_CHG_OILPAG] += done_oil;
    DO(r);
    phase(F_CARICA_HOSE_COMP, "hose compensation");
    DO(run(3, NULL, 0));
    return PC_OK;
}
static int p_charge(int param)
{
    static const int counters[] = { S_CHG_REFR, S_CHARGED, S_CHG_DYE, S_CHG_OILPOE, S_CHG_OILPAG };
    int r;
    done_ref = done_oil = done_dye = 0;
    if (g.autom.on) {
        want.mode = g.autom.mode, want.ref = g.autom.ref, want.oil = g.autom.oil, want.dye = g.autom.dye, want.poe = g.autom.poe;
        set_dat(IV_MODE, want.mode);
        r = charge();
    } else {
        set_dat(IV_REF, S.charge_default), set_dat(IV_OIL, 10), set_dat(IV_DYE, 7.5), set_dat(IV_POE, 10);
        set_dat(IV_REFLIM, g.setup[S_REFR_LIMIT]), set_dat(IV_OILLIM, 150), set_dat(IV_DYELIM, 15);
        phase(F_CARICA_IN_KG, "charge amounts");
        if ((r = ask(0, 0, 0)) == 1) {
            want.mode = (int)get_dat(IV_MODE);
            want.ref = get_dat(IV_REF) / 1000; /* the page enters grams */
            want.oil = get_dat(IV_OIL), want.dye = get_dat(IV_DYE), want.poe = get_dat(IV_POE);
            r = charge();
        } else if (r >= 0) r = R_ABORT;
    }
    g.autom.on = 0;
    save_setups(counters, 5);
    set_dat(0, done_ref), set_dat(1, done_oil), set_dat(2, done_dye); /* the amounts moved */
    return r;
}

/* Automatic: takes the amounts of the whole cycle; the pages that follow (R00, SCA, V00, C00) run
 * their procedures with them. */
static int p_automatic(int param)
{
    int r, first = 1;
    g.autom.on = 0;
    for (;;) {
        if (first) { /* the page reads these on its first entry only */
            set_dat(0, S.charge_default), set_dat(1, 10), set_dat(2, 7.5), set_dat(3, g.setup[S_TIMEVACUUM]);
            set_dat(6, g.setup[S_REFR_LIMIT]), set_dat(7, 150), set_dat(8, 15);
            first = 0;
        }
        phase(F_AUTO_ENTER, "automatic: values");
        if ((r = ask(0, 0, 0)) != 1) return r < 0 ? r : R_ABORT;
        want.mode = (int)get_dat(3), want.ref = get_dat(0) / 1000, want.dye = get_dat(2), want.oil = get_dat(1), want.poe = get_dat(5);
        if (want.ref <= S.tank - S.tank_reserve) break;
        DO(ask(M_WARNING, E_REFRIG_LOW, B_ESC)); /* Esc: back to the values */
    }
    g.autom.on = 1, g.autom.mode = want.mode, g.autom.ref = want.ref, g.autom.vac = get_dat(4);
    g.autom.oil = want.oil, g.autom.dye = want.dye, g.autom.poe = want.poe;
    phase(F_AUTO_START, "automatic: start");
    return R_QUIET;
}

/* Flushing: vacuum, then FlushCycles times a charge of fFlush_Charge_Refr kg recovered again,
 * taking the vehicle's oil out; then the oil drain. */
static int p_flush(int param)
{
    double amount = g.setup[S_FLUSH_REFR], oil;
    int r;
    phase(F_FLUSH_HELP, "flushing: connect");
    if ((r = ask(0, 0, 0)) != 1) return r < 0 ? r : R_ABORT;
    phase(F_FLUSH_CHECK_PRESSURE, "pressure check");
    DO(run(3, NULL, 0));
    if (S.vehicle > 0.05) { /* the system is full: OK recovers it first */
        if ((r = ask(M_WARNING, E_FLUSH_FULL, B_OK | B_ESC)) != 1) return r < 0 ? r : R_ABORT;
        phase(F_CHKFILTER, "filter check");
        DO(run(1, NULL, 0));
        DO(recover(S.vehicle_oil));
    }
    while (amount > S.tank - S.tank_reserve) {
        set_dat(0, fmax(0, S.tank - S.tank_reserve)), set_dat(1, amount);
        if ((r = ask(M_WARNING, E_FLUSH_NO_REFRIG, B_OK | B_ESC)) != 1) return r < 0 ? r : R_ABORT;
    }
    set_dat(0, fmax(5, g.setup[S_TIMEVACUUM]));
    phase(F_VUOTO_TIME, "vacuum time");
    if ((r = ask(0, 0, 0)) != 1 || g.fval[1] <= 0) return r < 0 ? r : R_ABORT;
    vac_min = g.fval[1], leak_min = 0;
    DO(vacuum());
    for (int k = 0; k < (int)S.flush_cycles; k++) {
        want.ref = amount, done_ref = 0;
        phase(F_CARICA_AIRPURGE, "air purge");
        DO(run(2, NULL, 0));
        set_dat(0, 1); /* the leak test passed */
        phase(F_CARICA_REFRIG, "flushing charge");
        DO(run(1e9, step_charge, 0));
        phase(F_CHKFILTER, "filter check");
        DO(run(1, NULL, 0));
        DO(recover(S.vehicle_oil / (k + 1))); /* each pass washes out less oil */
    }
    oil = S.sep_oil;
    DO(p_scaricoolio(0));
    set_dat(0, vac_min), set_dat(1, oil);
    return PC_OK;
}

/* Hose flush: the service hoses' refrigerant through the unit and recovered again. */
static int p_hoseflush(int param)
{
    double vehicle = S.vehicle, hoses = 0.1;
    int r, evacuated = S.evacuated;
    if ((r = ask(M_WARNING, HF_CONNECT, B_OK)) != 1) return r < 0 ? r : R_ABORT;
    phase(F_HOSEFLUSH, "hose flush");
    DO(run(5, NULL, 0));
    phase(F_HOSEFLUSH_TIME, "hose flush time");
    S.tank -= hoses, S.vehicle = hoses; /* the hoses stand for the vehicle meanwhile */
    r = run(30, step_time0, 0);
    if (r >= 0) {
        phase(F_CHKFILTER, "filter check");
        r = run(1, NULL, 0);
    }
    if (r >= 0) r = recover(0);
    S.tank += S.vehicle, S.vehicle = vehicle, S.evacuated = evacuated;
    DO(r);
    if ((r = ask(M_WARNING, HF_DISCONNECT, B_OK)) != 1) return r < 0 ? r : R_ABORT;
    if ((r = ask(M_WARNING, HF_TO_VEHICLE, B_OK)) != 1) return r < 0 ? r : R_ABORT;
    return PC_OK;
}

static int p_airpurge(int param) /* the air (non-condensable gas) out of the tank */
{
    phase(F_AIRPURGE_DELAY, "air purge: wait");
    DO(run(10, NULL, 1));
    phase(F_AIRPURGE, "air purge");
    DO(run(20, step_purge, 1));
    return PC_OK;
}


/* ---- the service, production and development procedures ---- */

#define ANSWER(x) do { int a_ = (x); if (a_ != 1) return a_ < 0 ? a_ : R_ABORT; } while (0) /* OK goes on */
/* The next AD_FLOATVALUE1 the page gives (an Esc, AD_USER 2, or STOP aborts). */
static int wait_value(void)
{
    unsigned seq = g.ans_seq;
    for (int r;;) {
        if ((r = tick_(0)) < 0) return r;
        if (r || (g.ans_seq != seq && g.answer == 2)) return R_ABORT;
        if (g.fval_seq != g.fval_seen) { g.fval_seen = g.fval_seq; return 1; }
    }
}
/* Waits for the user's answers, calling on(answer) for each and step(dt) each tick, until one
 * of them returns nonzero (its result). */
static int answers(int (*on)(int answer), int (*step)(double dt))
{
    unsigned seq = g.ans_seq;
    for (int r;;) {
        double t = g.elapsed;
        DO(r = tick());
        if (step && (r = step(g.elapsed - t))) return r;
        if (g.ans_seq != seq && (seq = g.ans_seq, r = on(g.answer))) return r;
    }
}

/* Scale calibration (param: the scale's channel): two reference weights (AD_FLOATVALUE1, kg for
 * the tank, g for the others) placed on it in turn give its gain and zero. */
static int p_tarature(int ch)
{
    double ref[2], x[2];
    if (ch < C_B1 || ch > C_B4) return R_ABORT;
    for (int k = 0; k < 2; k++) {
        DO(wait_value());
        ref[k] = g.fval[1], x[k] = ref[k] + drift(ch);
    }
    if (fabs(x[1] - x[0]) < 1e-6) return R_ABORT; /* one weight twice: nothing to reckon from */
    g.gain[ch] = (ref[1] - ref[0]) / (x[1] - x[0]), g.zero[ch] = ref[0] - g.gain[ch] * x[0];
    save_gz();
    return PC_OK;
}
/* Scale autozero: with the oil and dye bottles off (OK), those scales read 0. */
static int p_taratureveloci(int param)
{
    ANSWER(ask(0, 0, 0));
    DO(run(5, NULL, 0));
    for (int ch = C_B2; ch <= C_B4; ch++) g.zero[ch] = -g.gain[ch] * drift(ch);
    save_gz();
    return PC_OK;
}
/* Temperature calibration (param: the probe's channel): the reference probe's reading
 * (AD_FLOATVALUE1) gives the zero; the corrected reading is shown for OK. A correction beyond
 * 10 C is refused. */
static int p_taraturetemperatura(int ch)
{
    double x = S.ambient + drift(ch), zero;
    if (ch != C_T1 && ch != C_T3) return R_ABORT;
    DO(wait_value());
    if (fabs(g.fval[1] - (g.gain[ch] * x + g.zero[ch])) > 10) {
        send(M_ERROR, 0);
        return R_ABORT;
    }
    zero = g.fval[1] - g.gain[ch] * x;
    val(0, g.gain[ch] * x + zero);
    phase(F_RECUPERO, "temperature calibration: confirm"); /* the page waits for phase 5 */
    ANSWER(ask(0, 0, 0));
    g.zero[ch] = zero;
    save_gz();
    return PC_OK;
}

/* Pressure test: the hoses on the vehicle, its A/C run while the user reads the pressures, then
 * the hoses equalised and cleared into the unit. */
static int p_testpressioni(int param)
{
    static const int steps[] = { E_HOSE_HS, F_HOSE_EQUAL, E_HOSE_LS, F_HOSE_CLEAR, E_HOSE_END };
    phase(F_PT_MSG1 | B_OK | B_ESC, "pressure test: connect");
    ANSWER(ask(0, 0, 0));
    phase(F_PT_TEST, "pressure test: hoses filling");
    DO(run(20, NULL, 0));
    phase(F_PT_MSG2 | B_OK | B_ESC, "pressure test: the vehicle's A/C on");
    ANSWER(ask(0, 0, 0));
    phase(F_PT_MSG3 | B_OK | B_ESC, "pressure test: HP valve closed");
    ANSWER(ask(0, 0, 0));
    for (int i = 0; i < 5; i++) {
        if (i % 2 == 0) ANSWER(ask(M_WARNING, steps[i], B_OK));
        else {
            phase(steps[i], "pressure test: hoses");
            DO(run(10, NULL, 0));
        }
    }
    S.tank += fmin(0.05, S.vehicle), S.vehicle -= fmin(0.05, S.vehicle); /* the hoses' refrigerant */
    return PC_OK;
}

/* Tank refill from a cylinder (Source): the user's amount (data slot 0, kg; offered: what the
 * tank takes); slot 0 then the amount refilled. */
static int step_refill(double dt)
{
    double d = fmin(fmin(S.chg_rate * dt, want.ref - done_ref), S.source);
    S.source -= d, S.tank += d, done_ref += d;
    val(0, done_ref);
    return done_ref >= want.ref - 1e-6 || S.source <= 1e-6;
}
static int p_tankrefill(int param)
{
    int r;
    set_dat(0, fmax(0, S.tank_max - S.tank));
    phase(F_TREFILL_INPUT, "tank refill: amount");
    ANSWER(ask(0, 0, 0));
    want.ref = get_dat(0), done_ref = 0;
    phase(F_TREFILL_PRESSURE, "tank refill: source pressure");
    DO(run(3, NULL, 0));
    while (S.source < 0.05) { /* OK: try again (another cylinder) */
        ANSWER(ask(M_WARNING, E_SOURCE_EMPTY, B_OK | B_ESC));
        S.source = ini_num(VALUES, "SIM", "Source", 0);
    }
    phase(F_TREFILL_RUN, "tank refill");
    val(0, 0);
    r = run(1e9, step_refill, 0);
    g.setup[S_REPLENISHED] += done_ref;
    save_setup(S_REPLENISHED);
    DO(r);
    ANSWER(ask(M_WARNING, E_HP, B_OK)); /* close the cylinder's valve */
    phase(F_TREFILL_CLEARING, "tank refill: hoses");
    DO(run(10, NULL, 0));
    return PC_OK;
}

/* Vacuum pump oil change: the pump warmed up, cleared, drained and filled (slot 1: the oil to
 * add, ml); its oil time starts again. */
static int p_changevacuumoil(int param)
{
    phase(F_VOIL_TIME | B_OK | B_ESC, "vacuum pump oil: time");
    ANSWER(ask(0, 0, 0));
    phase(F_VOIL_START, "vacuum pump oil: warm-up");
    val(0, 0);
    DO(run(60, step_time0, 0));
    phase(F_VOIL_CLEARING, "vacuum pump oil: clearing");
    DO(run(10, NULL, 0));
    set_dat(1, g.setup[S_PUMPCAP]);
    phase(F_VOIL_DRAIN | B_OK, "vacuum pump oil: drain");
    ANSWER(ask(0, 0, 0));
    phase(F_VOIL_FILLPUMP | B_OK, "vacuum pump oil: fill");
    ANSWER(ask(0, 0, 0));
    g.setup[S_VACOILTIME] = 0;
    save_setup(S_VACOILTIME);
    return PC_OK;
}

/* Filter change: the filter cleared, replaced, and the new one's serial (data slots 0 and 1: its
 * 4 and 6 hex digits) checked: the unit's type and not the fitted filter (error 32, asked again). */
static int p_replacefilter(int param)
{
    ANSWER(ask(M_WARNING, E_FILTER_LIFE, B_OK | B_ESC));
    phase(F_FILTER_CLEAR, "filter: clearing");
    DO(run(20, NULL, 0));
    ANSWER(ask(M_WARNING, E_FILTER_REPLACE, B_OK));
    for (;;) {
        phase(F_FILTER_SERIAL | B_OK | B_ESC, "filter: serial");
        ANSWER(ask(0, 0, 0));
        if (lround(get_dat(0)) == lround(S.filter_type) && lround(get_dat(1)) != lround(S.filter_serial)) break;
        ANSWER(ask(M_ERROR, E_FILTER_SERIAL, B_OK));
    }
    S.filter_serial = lround(get_dat(1));
    g.setup[S_FILTER] = 0;
    save_setup(S_FILTER);
    return PC_OK;
}

/* Manual oil drain: OK opens (4) and closes (5) the separator's drain into the oil-out bottle,
 * Esc ends. */
static int drain_open;
static int drain_step(double dt)
{
    double d = drain_open ? fmin(S.oil_rate * dt, S.sep_oil) : 0;
    S.sep_oil -= d, S.oil_out += d;
    return 0;
}
static int drain_on(int a) { drain_open = a == 4 ? 1 : a == 5 ? 0 : drain_open; return a == 2 ? PC_OK : 0; }
static int p_scaricooliomanuale(int param)
{
    drain_open = 0;
    phase(F_DRAIN_MANUAL | B_OK | B_ESC, "manual oil drain");
    return answers(drain_on, drain_step);
}

/* Helium test: the valves opened (OK), then OK switches the compressor on and off; it stops at the
 * test pressure (15 bar); Esc ends. */
static double he_bar;
static int he_step(double dt)
{
    if (!(g.dig & 1u << 18) || (he_bar += 0.5 * dt) < 15) return 0;
    outputs(g.dig & ~(1u << 18));
    phase(F_HE_HP | B_OK | B_ESC, "helium test: test pressure");
    return 0;
}
static int he_on(int a)
{
    if (a == 1 && he_bar < 15) outputs(g.dig ^ 1u << 18);
    return a == 2 ? (outputs(g.dig & ~(1u << 18)), PC_OK) : 0;
}
static int p_testelio(int param)
{
    he_bar = 0;
    phase(F_HE_MSG1 | B_OK | B_ESC, "helium test: valves");
    ANSWER(ask(0, 0, 0));
    phase(F_HE_TEST | B_OK | B_ESC, "helium test");
    return answers(he_on, he_step);
}

/* Final tests (param: GIDTRIAL): vacuum of the user's minutes and leak test; circuit (OK opens
 * EV3, EV16, EV14, Esc closes them, 6-8 one each; Esc with all closed ends); charge of
 * ChargeDefault kg (Esc ends it). */
static const unsigned ct_valves[] = { 1u << 2, 1u << 15, 1u << 13 };
static int ct_on(int a)
{
    unsigned all = ct_valves[0] | ct_valves[1] | ct_valves[2];
    if (a == 2 && !(g.dig & all)) return PC_OK;
    outputs(a == 1 ? g.dig | all : a == 2 ? g.dig & ~all : a >= 6 && a <= 8 ? g.dig ^ ct_valves[a - 6] : g.dig);
    return 0;
}
static int p_collaudo(int trial)
{
    if (trial == 1) {
        phase(F_CT_CIRCUIT, "final test: circuit");
        return answers(ct_on, NULL);
    }
    if (trial == 2) {
        want.ref = S.charge_default, done_ref = 0;
        phase(F_CT_CHARGE, "final test: charge");
        val(0, 0);
        DO(run(1e9, step_charge, 1));
        return PC_OK;
    }
    if (vehicle_pressure() > 0.5) {
        set_dat(0, vehicle_pressure());
        DO(ask(M_ERROR, E_VAC_HIGHPRESSURE, B_ESC));
        return R_ABORT;
    }
    set_dat(0, g.setup[S_TIMEVACUUM]);
    phase(F_CT_VAC_ENTER, "final test: vacuum time");
    ANSWER(ask(0, 0, 0));
    phase(F_CT_VAC, "final test: vacuum");
    val(0, 0);
    DO(run(g.fval[1] * 60, step_time0, 0));
    S.evacuated = 1;
    phase(F_CT_LEAK, "final test: leak test");
    val(0, 0);
    DO(run(fmax(1, g.setup[S_TIMELEAK]) * 60, step_time0, 0));
    if (!S.vehicle_leak) return PC_OK;
    S.evacuated = 0;
    DO(ask(M_ERROR, E_VAC_LEAKFAIL, B_OK));
    return R_ABORT;
}

/* Tank tare: automatic (OK: the empty tank weighed) or entered (data slot 0, kg). */
static int p_settank_tare(int param)
{
    int r;
    phase(F_TARE_START, "tank tare");
    DO(run(2, NULL, 0));
    if ((r = ask(M_WARNING, E_TARE_AUTO, B_OK | B_ESC)) == 1) {
        ANSWER(ask(M_WARNING, E_TARE_EMPTY, B_OK));
        g.setup[S_TANKTARE] = g.adc[C_B1];
    } else {
        DO(r);
        set_dat(0, g.setup[S_TANKTARE]);
        phase(F_TARE_INPUT, "tank tare: value");
        ANSWER(ask(0, 0, 0));
        g.setup[S_TANKTARE] = get_dat(0);
    }
    save_setup(S_TANKTARE);
    return PC_OK;
}

/* Compressor HP cycle test: each cycle pushes refrigerant from the tank into the test bottle until
 * it reaches 18 bar (slots 0 pushed kg, 1 the bottle's, 2 the separator's, 3 the tank's pressure),
 * then gives it back and completes; it then waits in its result state: AD_USER 6 runs another
 * cycle, 9 switches the compressor off and ends. ABORTIOPROC stops a cycle. */
static double chp_kg;
static int chp_step(double dt)
{
    double bar = chp_kg * 6;
    if (g.halt) return 1;
    chp_kg += 0.02 * dt;
    val(0, chp_kg), val(1, bar), val(2, bar + 1), val(3, g.adc[C_P3]);
    return bar >= 18;
}
static int chp_on(int a) { return a == 6 || a == 9 ? a : 0; }
static int p_chptest(int param)
{
    for (int r = 6; r == 6; ) {
        g.halt = 0, chp_kg = 0;
        phase(F_CHP_START, "compressor HP cycle");
        outputs(g.dig | 1u << 18);
        if (S.tank - S.tank_reserve < 0.5) send(M_ERROR, E_CHP_TIMEOUT | B_OK);
        else DO(run(600, chp_step, 0));
        g.setup[S_COMPTIME] += g.elapsed / 60;
        save_setup(S_COMPTIME);
        if (!g.halt) send(M_COMPLETE, PC_OK);
        DO(r = answers(chp_on, NULL));
    }
    outputs(g.dig & ~(1u << 18));
    return R_QUIET;
}

static const struct proc PROCS[] = {
    /* IOPROC        script         pause (warning)   abort result    posts ADC */
    { P_STANDBY,     p_standby,     0,                PC_ABORT,       1 },
    { P_SERVICE,     p_service,     0,                PC_ABORT,       0 },
    { P_RECUPERO,    p_recupero,    W_PAUSA_RECUPERO, ERR_ABORT_USER, 0 },
    { P_SCARICOOLIO, p_scaricoolio, 0,                PC_ABORT,       0 },
    { P_AIRPURGE,    p_airpurge,    0,                PC_ABORT,       0 },
    { P_VACUUM,      p_vacuum,      E_PAUSE,          PC_ABORT,       0 },
    { P_CHARGE,      p_charge,      E_PAUSE,          PC_ABORT,       0 },
    { P_FLUSH,       p_flush,       0,                PC_ABORT,       0 },
    { P_AUTOMATIC,   p_automatic,   0,                PC_ABORT,       0 },
    { P_HOSEFLUSH,   p_hoseflush,   E_PAUSE,          PC_ABORT,       0 },
    { P_TARATURE,    p_tarature,    0,                PC_ABORT,       0 },
    { P_TARATUREVELOCI, p_taratureveloci, 0,          PC_ABORT,       0 },
    { P_TARATURETEMPERATURA, p_taraturetemperatura, 0, PC_ABORT,      0 },
    { P_TESTPRESSIONI, p_testpressioni, 0,            PC_ABORT,       1 },
    { P_TANKREFILL,  p_tankrefill,  0,                PC_ABORT,       0 },
    { P_CHANGEVACUUMOIL, p_changevacuumoil, 0,        PC_ABORT,       0 },
    { P_REPLACEFILTER, p_replacefilter, 0,            PC_ABORT,       0 },
    { P_SCARICOOLIOMANUALE, p_scaricooliomanuale, 0,  PC_ABORT,       0 },
    { P_TESTELIO,    p_testelio,    0,                PC_ABORT,       0 },
    { P_COLLAUDO,    p_collaudo,    0,                PC_ABORT,       0 },
    { P_SETTANK_TARE, p_settank_tare, 0,              PC_ABORT,       0 },
    { P_CHPTEST,     p_chptest,     0,                PC_ABORT,       0 },
};

/* The worker: runs each procedure asked for, then posts its PROCEDURECOMPLETE (a procedure
 * replaced by another, or by IDLE, ends silently). */
static void *worker(void *a)
{
    pthread_mutex_lock(&g.mu);
    while (!g.quit) {
        int code, param, r;
        const struct proc *p = NULL;
        if (g.req_seq == g.run_seq) { pthread_cond_wait(&g.cv, &g.mu); continue; }
        g.run_seq = g.req_seq, code = g.req_proc, param = g.req_param, g.stops = 0;
        pthread_mutex_unlock(&g.mu);
        for (size_t i = 0; i < sizeof PROCS / sizeof *PROCS; i++) if (PROCS[i].code == code) p = &PROCS[i];
        g.cur = code;
        if (code != P_IDLE && code != P_STANDBY) load_sim();
        if (code != P_IDLE) {
            static const struct proc none = { 0, NULL, 0, PC_ABORT, 0 };
            cur_proc = p ? p : &none;
            g.post_adc = cur_proc->post_adc;
            snprintf(g.text, sizeof g.text, "procedure %d", code);
            g.elapsed = 0;
            send(M_START, 0);
            /* the page takes PROCEDURESTART (a tick) before the procedure's first message; a
             * procedure this stand-in does not run ends at once */
            r = tick_(0) < 0 ? R_CANCEL : p ? p->fn(param) : R_ABORT;
            if (r == R_ABORT) r = cur_proc->abort_code, g.autom.on = 0;
            if (r == R_HP) r = PC_ABORT_HP;
            if (r > 0) send(M_COMPLETE, r);
            trace("procedure %d ends: %d", code, r);
            g.post_adc = 0;
            outputs(0); /* the machine at rest */
            if (code != P_STANDBY) save_sim();
        } else p_idle(param);
        g.cur = P_IDLE;
        pthread_mutex_lock(&g.mu);
    }
    pthread_mutex_unlock(&g.mu);
    return NULL;
}

static void start_worker(void)
{
    pthread_mutex_lock(&g.mu);
    if (!g.thread_on && !pthread_create(&g.th, NULL, worker, NULL)) g.thread_on = 1, g.quit = 0;
    pthread_mutex_unlock(&g.mu);
}

/* ---- the library's calls ---- */

static int inited;
static void init(void)
{
    if (inited) return;
    inited = 1;
    cloc = newlocale(LC_ALL_MASK, "C", (locale_t)0);
    init_post();
    read_config();
}

intptr_t eac_InitLibrary(int32_t mode, int32_t *major, int32_t *minor)
{
    init();
    if (major) *major = 1;
    if (minor) *minor = 0;
    trace("InitLibrary");
    return 0;
}
int32_t eac_ReadConfiguration(int32_t mode) { init(); read_config(); sensors(); return 0; }
int32_t eac_SetupMainThread(int32_t mode) { init(); start_worker(); return 0; }
int32_t eac_PilotaThread(int32_t come)
{
    pthread_mutex_lock(&g.mu);
    g.run = come != 0;
    pthread_cond_broadcast(&g.cv);
    pthread_mutex_unlock(&g.mu);
    return 0;
}
int32_t eac_EndThread(void)
{
    pthread_mutex_lock(&g.mu);
    g.quit = 1;
    pthread_cond_broadcast(&g.cv);
    pthread_mutex_unlock(&g.mu);
    if (g.thread_on && !pthread_equal(g.th, pthread_self())) pthread_join(g.th, NULL);
    g.thread_on = 0;
    return 0;
}
int32_t eac_SetMemoryAdcVal(ioval *p, int32_t id)
{
    int r = set_memory(p, id, 0);
    if (id == NADC - 1) init(), sensors();
    return r;
}
int32_t eac_SetMemoryDatVal(ioval *p, int32_t id) { return set_memory(p, id, 1); }

int32_t eac_GoProcedure(int32_t come, int32_t param)
{
    init();
    trace("GoProcedure %d %d", come, param);
    start_worker();
    pthread_mutex_lock(&g.mu);
    g.req_proc = come, g.req_param = param, g.req_seq++, g.stops = 0;
    g.phase_seq = g.ans_seq, g.fval_seen = g.fval_seq, g.halt = 0; /* what comes after counts */
    pthread_cond_broadcast(&g.cv);
    pthread_mutex_unlock(&g.mu);
    return 0;
}

int32_t eac_Notify(int32_t what, int32_t p1, int32_t p2, int32_t p3)
{
    init();
    trace("Notify %d %d %d %d", what, p1, p2, p3);
    switch (what) {
    case N_KEYB: post(g.msg_keyb, p1, 0); break;
    case N_IODIG: outputs(p1 == 0 ? (p3 ? g.dig | (unsigned)p2 : g.dig & ~(unsigned)p2) : (unsigned)p2); break;
    case N_USER:
        pthread_mutex_lock(&g.mu);
        if (g.cur != P_IDLE && g.cur != P_STANDBY) g.stops++;
        pthread_cond_broadcast(&g.cv);
        pthread_mutex_unlock(&g.mu);
        break;
    case N_WRITEFILE:
        if (p1 == 0) for (int i = 0; i < NSETUP; i++) save_setup(i);
        else save_gz();
        break;
    default: return 1;
    }
    return 0;
}

int32_t eac_SetValue(int32_t which, float v)
{
    trace("SetValue %d %g", which, v);
    pthread_mutex_lock(&g.mu);
    if (which == A_ADUSER) g.answer = (int)v, g.ans_seq++;
    else if (which > 0 && which < 5) g.fval[which] = v, g.fval_seq++;
    if (which == 1 && g.cur == P_SERVICE && v >= 0 && v < NADC) g.watch ^= 1u << (int)v; /* its channels */
    pthread_cond_broadcast(&g.cv);
    pthread_mutex_unlock(&g.mu);
    return which >= 0 && which < 5 ? 0 : 1;
}

int32_t eac_GetData(int32_t type, int32_t which, float *f0, float *f1)
{
    init();
    if (type == T_ADCVAL) {
        if (which < 0 || which >= NADC) return 1;
        *f0 = g.gain[which], *f1 = g.zero[which];
        return 0;
    }
    if (which < 0 || which >= NSETUP) return 1;
    *f0 = g.setup[which];
    if (f1) *f1 = 0;
    return 0;
}
int32_t eac_SetData(int32_t type, int32_t which, float f0, float f1)
{
    init();
    if (type == T_ADCVAL) {
        if (which < 0 || which >= NADC) return 1;
        g.gain[which] = f0, g.zero[which] = f1;
        save_gz();
        return 0;
    }
    if (which < 0 || which >= NSETUP) return 1;
    g.setup[which] = f0;
    sensors();
    return 0;
}

/* The value buffers the app passes: a String it sized with spaces. Passed ByVal (as declared) Mono
 * hands over a copy, so what is written here does not reach the app; passed ByRef it hands over a
 * pointer to the (UTF-8) copy, which comes back; with CharSet.Unicode the string itself (UTF-16). */
static void out_str(void *arg, const char *s)
{
    unsigned char *p = arg;
    size_t cap, n = strlen(s), i;
    int text = 1;
    if (!p) return;
    if (p[0] >= 0x20 && !p[1] && p[2] >= 0x20 && !p[3]) { /* UTF-16 */
        uint16_t *w = arg;
        for (cap = 0; w[cap]; cap++) ;
        for (i = 0; i < n && i < cap; i++) w[i] = (unsigned char)s[i];
        if (i < cap) w[i] = 0;
        return;
    }
    for (i = 0; i < 8; i++) text &= p[i] >= 0x20 && p[i] < 0x7F;
    char *d = text ? (char *)p : *(char **)p;
    if (!d) return;
    cap = strlen(d);
    if (n > cap) n = cap;
    memcpy(d, s, n);
    d[n] = 0;
}
/* A string argument as UTF-8 (the app's Ansi default), or narrowed from UTF-16. */
static const char *in_str(const char *s, char *buf, size_t n)
{
    size_t i;
    if (!s || !s[0] || s[1] || !s[2] || s[3]) return s;
    for (i = 0; i + 1 < n && ((const uint16_t *)s)[i]; i++) buf[i] = (char)((const uint16_t *)s)[i];
    buf[i] = 0;
    return buf;
}

int32_t eac_GetString(int32_t which, void *buf)
{
    out_str(buf, g.cur != P_IDLE ? g.text : "");
    return 0;
}

int32_t eac_IniGetValueString(const char *file, const char *sec, const char *key, void *value)
{
    char f[512], s[256], k[256], v[512] = "";
    int ok;
    if (!file || !key) return 0;
    file = in_str(file, f, sizeof f), sec = in_str(sec, s, sizeof s), key = in_str(key, k, sizeof k);
    ok = ini_get(file, sec, values_key(file, sec, key), v, sizeof v);
    out_str(value, v);
    trace("IniGet %s [%s] %s = %s", file, sec ? sec : "", key, v);
    return ok;
}
int32_t eac_IniWriteValueString(const char *file, const char *sec, const char *key, const char *value)
{
    char f[512], s[256], k[256], v[512];
    if (!file || !key) return 0;
    file = in_str(file, f, sizeof f), sec = in_str(sec, s, sizeof s), key = in_str(key, k, sizeof k);
    value = in_str(value ? value : "", v, sizeof v);
    trace("IniWrite %s [%s] %s = %s", file, sec ? sec : "", key, value);
    return ini_set(file, sec, values_key(file, sec, key), value);
}

/* ---- utilities: EEPROM (the serial number at 0..10), clock, buzzer, digital I/O, ADC ---- */

static void eeprom_load(void)
{
    char k[16], b[32];
    memset(g.eeprom, 0xFF, sizeof g.eeprom);
    for (int i = 0, n = strlen(S.serial); i < 11; i++) g.eeprom[i] = i < n ? (unsigned char)S.serial[i] : ' ';
    for (int i = 11; i < (int)sizeof g.eeprom; i++) {
        snprintf(k, sizeof k, "%d", i);
        if (ini_get(VALUES, "EEPROM", k, b, sizeof b)) g.eeprom[i] = (unsigned char)atoi(b);
    }
}
static void eeprom_write(unsigned addr, unsigned char b)
{
    char k[16], v[16];
    addr %= sizeof g.eeprom;
    g.eeprom[addr] = b;
    if (addr < 11) {
        char sn[12];
        for (int i = 0; i < 11; i++) sn[i] = g.eeprom[i] >= 0x20 && g.eeprom[i] < 0x7F ? g.eeprom[i] : ' ';
        sn[11] = 0;
        ini_set(VALUES, "SIM", "SerialNumber", strcpy(S.serial, trim(sn)));
        return;
    }
    snprintf(k, sizeof k, "%u", addr), snprintf(v, sizeof v, "%u", b);
    ini_set(VALUES, "EEPROM", k, v);
}
static void rtc(struct tm *t)
{
    time_t now = time(NULL) + (time_t)S.clock_offset;
    localtime_r(&now, t);
}
static void rtc_set(struct tm *t)
{
    time_t want = mktime(t);
    if (want != (time_t)-1) S.clock_offset = difftime(want, time(NULL)), ini_setnum(VALUES, "SIM", "ClockOffset", S.clock_offset);
}

int32_t eac_IoUtility(int32_t which, uint8_t *p0, uint16_t *p1, uint16_t *p2, uint16_t *p3)
{
    struct tm t;
    static int eeprom_on;
    init();
    if (!eeprom_on) eeprom_on = 1, eeprom_load();
    if (which != U_ABORTIOPROC || g.cur != P_IDLE) trace("IoUtility %d", which);
    switch (which) {
    case U_BUZZEROFF: case U_BUZZERON: g.buzzer = which == U_BUZZERON; return 0;
    case U_LCDOFF: case U_LCDON: g.lcd = which == U_LCDON; return 0;
    case U_READEEPROMB: *p0 = g.eeprom[*p1 % sizeof g.eeprom]; return 0;
    case U_WRITEEEPROMB: eeprom_write(*p1, *p0); return 0;
    case U_GETDATE: rtc(&t); *p1 = t.tm_year + 1900, *p2 = t.tm_mon + 1, *p3 = t.tm_mday; return 0;
    case U_GETTIME: rtc(&t); *p1 = t.tm_hour, *p2 = t.tm_min, *p3 = t.tm_sec; return 0;
    case U_SETDATE: rtc(&t); t.tm_year = *p1 - 1900, t.tm_mon = *p2 - 1, t.tm_mday = *p3, t.tm_isdst = -1; rtc_set(&t); return 0;
    case U_SETTIME: rtc(&t); t.tm_hour = *p1, t.tm_min = *p2, t.tm_sec = *p3, t.tm_isdst = -1; rtc_set(&t); return 0;
    case U_ADCCALIBRATION: /* raw reading of channel p0: p2 counts, p3 zero */
        if (*p0 < NADC) *p2 = (uint16_t)counts(*p0), *p3 = 0;
        return 0;
    case U_OUTIODIG: outputs(*p2 ? g.dig | *p1 : g.dig & ~(unsigned)*p1); return 0;
    case U_GETVERSION: case U_GW_GETINFOCPU: *p0 = 1; return 0;
    case U_BEEP: case U_BEEP_ERR: case U_STRINGTODISPLAY: case U_MSGDISPLAY_ON: case U_START_PROGRESSBAR: return 0;
    case U_CLOSE: return 0;
    case U_UNIONEON: case U_UNIONEOFF: g.lcd = which == U_UNIONEON; return 0;
    case U_ABORTIOPROC: /* stops the running procedure's flow: it waits in its result state */
        g.halt = g.cur != P_IDLE;
        return 0;
    case U_HOLES: case U_TIGRE_RELE: case U_U15_DIG: /* digital output p1 set to p2 */
        if (*p1 < 32) outputs(*p2 ? g.dig | 1u << *p1 : g.dig & ~(1u << *p1));
        return 0;
    case U_RESET: return 0;
    case U_GETALLIODIG: return (int32_t)g.dig;
    case U_READADC:
        return *p1 < NADC ? counts(*p1) : 0;
    }
    return 1;
}

/* ---- printer: the lines of each job go to printer.txt in the unit ---- */

int32_t eacPrnInit(void) { return 1; }
int32_t eacPrnClose(void) { return 1; }
int32_t eacPrnAddLine(uint16_t format, const uint16_t *text) /* declared Unicode (as on CE) */
{
    char b[1200], line[1000];
    size_t n = 0;
    for (unsigned c; text && (c = *text) && n + 4 < sizeof line; text++) { /* as UTF-8 */
        if (c >= 0xD800 && c < 0xDC00 && text[1] >= 0xDC00 && text[1] < 0xE000) c = 0x10000 + ((c - 0xD800) << 10) + (*++text - 0xDC00);
        if (c < 0x80) line[n++] = c;
        else if (c < 0x800) line[n++] = 0xC0 | c >> 6, line[n++] = 0x80 | (c & 63);
        else if (c < 0x10000) line[n++] = 0xE0 | c >> 12, line[n++] = 0x80 | (c >> 6 & 63), line[n++] = 0x80 | (c & 63);
        else line[n++] = 0xF0 | c >> 18, line[n++] = 0x80 | (c >> 12 & 63), line[n++] = 0x80 | (c >> 6 & 63), line[n++] = 0x80 | (c & 63);
    }
    line[n] = 0;
    if (format & 64) snprintf(b, sizeof b, "[image %s]", line);          /* a bitmap */
    else if (format & 128) snprintf(b, sizeof b, "%.*s", atoi(line) > 0 ? atoi(line) - 1 : 0, "\n\n\n\n\n\n\n\n\n"); /* feed */
    else snprintf(b, sizeof b, "%s", line);
    g.prn = realloc(g.prn, (g.nprn + 1) * sizeof *g.prn);
    g.prn[g.nprn++] = strdup(b);
    return g.nprn;
}
int32_t eacPrnPrint(void)
{
    char path[1100];
    FILE *f;
    unit_path("\\printer.txt", path, sizeof path);
    if ((f = fopen(path, "ab"))) {
        for (int i = 0; i < g.nprn; i++) fprintf(f, "%s\n", g.prn[i]);
        fputs("\f\n", f);
        fclose(f);
    }
    trace("printed %d lines to %s", g.nprn, path);
    for (int i = 0; i < g.nprn; i++) free(g.prn[i]);
    g.nprn = 0;
    return f ? 0 : 1;
}
int32_t eacPrnStatus(void) { return 0; } /* idle */
int32_t eacPrnPrinterId(void) { return 3; } /* STSID_mPLUS2 */
int32_t eacPrnSetCodepage(uint16_t cp) { g.prn_cp = cp; return 0; }
int32_t eacPrnSelectPrinterCodePage(uint8_t cp) { g.prn_cp = cp; return 0; }
int32_t eacPrnProgram(const char *file)
{
    char path[1100];
    struct stat st;
    unit_path(file ? file : "", path, sizeof path);
    return file && !stat(path, &st) && S_ISREG(st.st_mode) ? 0 : 1;
}

/* ---- Bluetooth (no radio here: the calls answer as on success), protection, crypt ---- */

static uint64_t bt_addr;
int16_t BT_CONNECT(uint64_t addr, const char *name) { bt_addr = addr; return 0; }
void BT_DISCONNECT(uint64_t addr) { if (addr == bt_addr) bt_addr = 0; }
void BT_SETINQUIRY(uint64_t addr) { }
int16_t BT_WRITEREG(uint64_t addr) { return 0; }
void BT_CLEARINQUIRY(void) { }
int16_t BT_STOPINQUIRY(void) { return 0; }

/* The licence: no code is ever stored or accepted. Mode 0 reads (pCode unchanged), 1 writes
 * (refused), 2 checks a code (refused: not 1), 3 compares the stored code (0: none stored). */
uint8_t SoftwareProtection(char *code, uint8_t mode, uint32_t id, uint32_t version)
{
    trace("SoftwareProtection mode %d: refused", mode);
    return mode == 3 || mode == 0 ? 0 : 0xFF;
}
/* The hidden strings of protected databases stay hidden: nothing is decoded. */
void I007crypt(char *s, uint32_t id, uint32_t len) { }
