/* Stand-in for the SDRplay receiver and its native mir_sdr API, which can't be had here.
 * Mono loads this as libmir_sdr_api.so for SDRPlay.vb's Lib "mir_sdr_api.dll". It keeps one
 * receiver's state and delivers a complex tone with noise and periodic impulses, in real time.
 * Environment: MIR_SDR_HWVER (1 RSP1, 2 RSP2, 3 RSPduo, 255 RSP1A; default 1) and MIR_SDR_TONE_HZ
 * (tone above the tuned frequency; default fs/8), both read at each Init. */
#include <math.h>
#include <stdio.h>
#include <stdlib.h>
#include <time.h>

enum { Success = 0, OutOfRange = 3, AlreadyInitialised = 9, NotInitialised = 10 };
enum { ANTENNA_B = 6 };

#define SAMPLES_PER_PACKET 8064 /* not a power of two, so frames straddle packets */
#define IMPULSE_PERIOD 131072
#define IMPULSE 30000

typedef struct { float curr, max, min; } GainValues;

static int initialised, debug, gr = 40, antenna = 5, hwver = 1;
static double fs, rf, tone, phase;
static unsigned long long sample;
static struct timespec started;
static unsigned int seed = 12345;
static int params[512];

#define LOG(...) do { if (debug) { fprintf(stderr, "mir_sdr: " __VA_ARGS__); fputc('\n', stderr); } } while (0)

static double seconds_since(const struct timespec *t0)
{
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return (t.tv_sec - t0->tv_sec) + 1e-9 * (t.tv_nsec - t0->tv_nsec);
}

int mir_sdr_ApiVersion(float *version) { *version = 1.0f; LOG("ApiVersion %.2f", *version); return Success; }
int mir_sdr_DebugEnable(unsigned int enable) { debug = enable != 0; LOG("DebugEnable %u", enable); return Success; }

int mir_sdr_Init(int gRdB, double fsMHz, double rfMHz, int bwType, int ifType, int *samplesPerPacket)
{
    const char *v;
    LOG("Init gr %d fs %.6f MHz rf %.6f MHz bw %d if %d", gRdB, fsMHz, rfMHz, bwType, ifType);
    if (initialised) return AlreadyInitialised;
    if (fsMHz < 1.0 || fsMHz > 12.0) return OutOfRange;
    fs = fsMHz * 1e6;
    rf = rfMHz * 1e6;
    gr = gRdB;
    v = getenv("MIR_SDR_HWVER");
    hwver = v && *v ? atoi(v) : 1;
    v = getenv("MIR_SDR_TONE_HZ");
    tone = v && *v ? atof(v) : fs / 8;
    phase = 0;
    sample = 0;
    clock_gettime(CLOCK_MONOTONIC, &started);
    *samplesPerPacket = SAMPLES_PER_PACKET;
    initialised = 1;
    return Success;
}

int mir_sdr_Uninit(void)
{
    LOG("Uninit");
    if (!initialised) return NotInitialised;
    initialised = 0;
    return Success;
}

int mir_sdr_GetHwVersion(unsigned char *ver) { *ver = (unsigned char)hwver; LOG("GetHwVersion %d", hwver); return Success; }

int mir_sdr_ReadPacket(short *xi, short *xq, unsigned int *firstSampleNum, int *grChanged, int *rfChanged, int *fsChanged)
{
    double amplitude, noise, dphase, ahead;
    int i;
    LOG("ReadPacket sample %llu", sample);
    if (!initialised) return NotInitialised;
    amplitude = 2000.0 * pow(10.0, -(gr - 40) / 20.0);
    if (antenna == ANTENNA_B) amplitude /= 2;
    noise = 50.0 * amplitude / 2000.0;
    dphase = 2 * M_PI * tone / fs;
    *firstSampleNum = (unsigned int)sample;
    for (i = 0; i < SAMPLES_PER_PACKET; i++, sample++) {
        if (sample % IMPULSE_PERIOD == 0) {
            xi[i] = IMPULSE;
            xq[i] = IMPULSE;
        } else {
            xi[i] = (short)lrint(amplitude * cos(phase) + noise * (2.0 * rand_r(&seed) / RAND_MAX - 1));
            xq[i] = (short)lrint(amplitude * sin(phase) + noise * (2.0 * rand_r(&seed) / RAND_MAX - 1));
        }
        phase = fmod(phase + dphase, 2 * M_PI);
    }
    *grChanged = *rfChanged = *fsChanged = 0;
    ahead = sample / fs - seconds_since(&started);
    if (ahead > 0) {
        struct timespec pause = { (time_t)ahead, (long)((ahead - (time_t)ahead) * 1e9) };
        nanosleep(&pause, NULL);
    }
    return Success;
}

int mir_sdr_SetGr(int gRdb, int abs, int syncUpdate)
{
    LOG("SetGr %d abs %d sync %d", gRdb, abs, syncUpdate);
    if (!initialised) return NotInitialised;
    if (gRdb < 0 || gRdb > 59) return OutOfRange;
    gr = gRdb;
    return Success;
}

int mir_sdr_GetCurrentGain(GainValues *g)
{
    LOG("GetCurrentGain");
    if (!initialised) return NotInitialised;
    g->curr = 100.0f - gr;
    g->max = 100.0f;
    g->min = 100.0f - 59;
    return Success;
}

int mir_sdr_SetParam(int id, int value)
{
    LOG("SetParam %d %d", id, value);
    if (id >= 0 && id < 512) params[id] = value;
    return Success;
}

int mir_sdr_RSPII_AntennaControl(int select)
{
    LOG("RSPII_AntennaControl %d", select);
    if (!initialised) return NotInitialised;
    antenna = select;
    return Success;
}

/* Options that the stand-in keeps and answers 0 to. */
#define OPTION(name, type) \
    static type name##_value; \
    int mir_sdr_##name(type v) { LOG(#name " %g", (double)v); name##_value = v; return Success; }

OPTION(AmPortSelect, int)
OPTION(RSPII_BiasTControl, unsigned int)
OPTION(RSPII_RfNotchEnable, unsigned int)
OPTION(rsp1a_DabNotch, unsigned int)
OPTION(rsp1a_BroadcastNotch, unsigned int)
OPTION(rsp1a_BiasT, unsigned int)
OPTION(RSP_SetGrLimits, int)
OPTION(SetDcTrackTime, int)
OPTION(SetPpm, double)
OPTION(rspDuo_DabNotch, int)
OPTION(rspDuo_BroadcastNotch, int)
OPTION(rspDuo_BiasT, int)
OPTION(rspDuo_Tuner1AmNotch, int)
OPTION(rspDuo_TunerSel, int)

static int dc_mode, dc_speedup;
int mir_sdr_SetDcMode(int dcCal, int speedup) { LOG("SetDcMode %d %d", dcCal, speedup); dc_mode = dcCal; dc_speedup = speedup; return Success; }
