/* Stand-in for the SDRplay API 3 library (sdrplay_api.dll), its driver and service: one simulated
 * receiver that streams computed I/Q samples through the stream callback at the sample rate the
 * program set. Layouts mirror the program's own declarations (SdrplayApi3Interop.vb,
 * SdrplayApi3Adapter.NativeTypes.vb). Environment:
 *   SDRPLAY_STUB_HWVER    model code (1, 2, 3 RSPduo, 4, 7, 255; default 255)
 *   SDRPLAY_STUB_TONE_HZ  RF frequency of a complex tone (none when unset)
 * The tone appears at (tone - rfHz) in baseband when inside the sampled band, over noise, with
 * amplitude falling as 10^(-gRdB/20). */
#include <math.h>
#include <pthread.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>

enum { Success = 0, Fail = 1, InvalidParam = 2, AlreadyInitialised = 9, NotInitialised = 10 };

typedef struct { char SerNo[64]; int32_t hwVer; int32_t tuner; int32_t rspDuoMode; int32_t valid;
                 double rspDuoSampleFreq; void *dev; } DeviceT;
typedef struct { void *devParams, *rxChannelA, *rxChannelB; } DeviceParamsT;
typedef struct { double fsHz; uint8_t syncUpdate, reCal; } FsFreqT;
typedef struct { uint32_t sampleNum, period; } SyncUpdateT;
typedef struct { uint8_t resetGainUpdate, resetRfUpdate, resetFsUpdate; } ResetFlagsT;
typedef struct { uint8_t hdrEnable, biasTEnable; int32_t antennaSel; uint8_t rfNotchEnable, rfDabNotchEnable; } RspDxParamsT;
typedef struct { double ppm; FsFreqT fsFreq; SyncUpdateT syncUpdate; ResetFlagsT resetFlags; int32_t mode;
                 uint32_t samplesPerPkt; uint8_t rsp1aRfNotch, rsp1aRfDabNotch; uint8_t rsp2ExtRefOutputEn;
                 int32_t rspDuoExtRefOutputEn; RspDxParamsT rspDxParams; } DevParamsT;
typedef struct { int32_t gRdB; uint8_t LNAstate, syncUpdate; int32_t minGr; float curr, max, min; } GainT;
typedef struct { double rfHz; uint8_t syncUpdate; } RfFreqT;
typedef struct { uint8_t dcCal, speedUp; int32_t trackTime, refreshRateTime; } DcOffsetTunerT;
typedef struct { int32_t bwType, ifType, loMode; GainT gain; RfFreqT rfFreq; DcOffsetTunerT dcOffsetTuner; } TunerParamsT;
typedef struct { int32_t enable, setPoint_dBfs; uint16_t attack_ms, decay_ms, decay_delay_ms, decay_threshold_dB; int32_t syncUpdate; } AgcT;
typedef struct { uint8_t DCenable, IQenable; uint8_t decEnable, decimationFactor, wideBandSignal; AgcT agc; int32_t adsbMode; } ControlParamsT;
typedef struct { uint8_t biasTEnable; int32_t amPortSel, antennaSel; uint8_t rfNotchEnable; } Rsp2TunerParamsT;
typedef struct { uint8_t biasTEnable; int32_t tuner1AmPortSel; uint8_t tuner1AmNotchEnable, rfNotchEnable, rfDabNotchEnable, resetGainUpdate, resetRfUpdate; } RspDuoTunerParamsT;
typedef struct { TunerParamsT tunerParams; ControlParamsT ctrlParams; uint8_t rsp1aBiasTEnable; Rsp2TunerParamsT rsp2TunerParams;
                 RspDuoTunerParamsT rspDuoTunerParams; int32_t rspDxHdrBw; } RxChannelParamsT;
typedef struct { uint32_t firstSampleNum; int32_t grChanged, rfChanged, fsChanged; uint32_t numSamples; } StreamCbParamsT;
typedef void (*StreamCb)(int16_t *xi, int16_t *xq, StreamCbParamsT *params, uint32_t numSamples, uint32_t reset, void *ctx);
typedef void (*EventCb)(int eventId, int tuner, void *params, void *ctx);
typedef struct { StreamCb StreamACbFn, StreamBCbFn; EventCb EventCbFn; } CallbackFnsT;
typedef struct { char file[256]; char function[256]; int32_t line; char message[1024]; } ErrorInfoT;

static DevParamsT devParams;
static RxChannelParamsT rxA, rxB;
static DeviceParamsT deviceParams;
static ErrorInfoT lastError;
static int hwver, selected, running, stopping;
static double toneHz;
static int haveTone;
static pthread_t worker;
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static CallbackFnsT callbacks;
static void *context;
/* Values in effect: taken from the parameter blocks at Init and by Update. */
static double activeFs, activeRf;
static int activeGr, grChanged, rfChanged, fsChanged;

static int fail(int code, const char *function, const char *message) {
    strcpy(lastError.file, "sdrplay_api.c");
    strncpy(lastError.function, function, sizeof lastError.function - 1);
    strncpy(lastError.message, message, sizeof lastError.message - 1);
    return code;
}

static RxChannelParamsT *channel(void) { return selected == 2 && hwver == 3 ? &rxB : &rxA; }

int sdrplay_api_Open(void) { return Success; }
int sdrplay_api_Close(void) { return Success; }
int sdrplay_api_ApiVersion(float *apiVer) { *apiVer = 3.15f; return Success; }
int sdrplay_api_LockDeviceApi(void) { return Success; }
int sdrplay_api_UnlockDeviceApi(void) { return Success; }
int sdrplay_api_DisableHeartbeat(void) { return Success; }
ErrorInfoT *sdrplay_api_GetLastError(DeviceT *device) { (void)device; return &lastError; }
ErrorInfoT *sdrplay_api_GetLastErrorByType(DeviceT *device, int type, uint64_t *time) {
    (void)device; (void)type; if (time) *time = 0; return &lastError;
}

int sdrplay_api_GetDevices(DeviceT *devices, uint32_t *numDevs, uint32_t maxDevs) {
    const char *hw = getenv("SDRPLAY_STUB_HWVER");
    hwver = hw ? atoi(hw) : 255;
    *numDevs = 0;
    if (maxDevs < 1) return Success;
    memset(devices, 0, sizeof *devices);
    strcpy(devices->SerNo, "SIM0000001");
    devices->hwVer = hwver;
    devices->tuner = 1;
    devices->rspDuoMode = hwver == 3 ? 1 | 4 : 0;
    devices->valid = 1;
    *numDevs = 1;
    return Success;
}

int sdrplay_api_SelectDevice(DeviceT *device) {
    /* The one receiver is selected whatever the record's serial holds: Mono hands this record
     * over with the serial as a pointer, not as the 64 characters the declaration names. */
    if (device == NULL) return fail(InvalidParam, "SelectDevice", "no device");
    selected = device->tuner == 2 ? 2 : 1;
    device->dev = &deviceParams;
    memset(&devParams, 0, sizeof devParams);
    memset(&rxA, 0, sizeof rxA);
    devParams.fsFreq.fsHz = 2e6;
    rxA.tunerParams.rfFreq.rfHz = 200e6;
    rxA.tunerParams.bwType = 200;
    rxA.tunerParams.gain.gRdB = 50;
    rxB = rxA;
    deviceParams.devParams = &devParams;
    deviceParams.rxChannelA = &rxA;
    deviceParams.rxChannelB = hwver == 3 ? &rxB : NULL;
    return Success;
}

int sdrplay_api_ReleaseDevice(DeviceT *device) { device->dev = NULL; selected = 0; return Success; }

int sdrplay_api_GetDeviceParams(void *dev, DeviceParamsT **params) {
    if (dev != &deviceParams) return fail(InvalidParam, "GetDeviceParams", "device not selected");
    *params = &deviceParams;
    return Success;
}

static void take_effect(void) {
    pthread_mutex_lock(&lock);
    if (activeGr != channel()->tunerParams.gain.gRdB) grChanged = 1;
    if (activeRf != channel()->tunerParams.rfFreq.rfHz) rfChanged = 1;
    if (activeFs != devParams.fsFreq.fsHz) fsChanged = 1;
    activeGr = channel()->tunerParams.gain.gRdB;
    activeRf = channel()->tunerParams.rfFreq.rfHz;
    activeFs = devParams.fsFreq.fsHz;
    pthread_mutex_unlock(&lock);
}

static uint64_t rng = 88172645463325252ull;
/* Roughly normal noise: the sum of four uniform values, standard deviation about 8 counts. */
static double noise(void) {
    double s = 0;
    for (int i = 0; i < 4; i++) {
        rng ^= rng << 13; rng ^= rng >> 7; rng ^= rng << 17;
        s += (double)(rng >> 11) / 9007199254740992.0 - 0.5;
    }
    return s * 8.0 * sqrt(3.0);
}

static void *stream(void *arg) {
    (void)arg;
    uint32_t n = devParams.samplesPerPkt;
    int16_t *xi = malloc(n * sizeof *xi), *xq = malloc(n * sizeof *xq);
    double re = 1, im = 0;
    uint32_t sampleNum = 0;
    int reset = 1;
    struct timespec t0, due;
    clock_gettime(CLOCK_MONOTONIC, &t0);
    double elapsed = 0;
    while (!stopping) {
        pthread_mutex_lock(&lock);
        double fs = activeFs, offset = toneHz - activeRf;
        double amplitude = haveTone && fabs(offset) < fs / 2 ? 8000.0 * pow(10.0, -activeGr / 20.0) : 0;
        StreamCbParamsT p = { sampleNum, grChanged, rfChanged, fsChanged, n };
        grChanged = rfChanged = fsChanged = 0;
        pthread_mutex_unlock(&lock);
        double wr = cos(2 * M_PI * offset / fs), wi = sin(2 * M_PI * offset / fs);
        for (uint32_t i = 0; i < n; i++) {
            xi[i] = (int16_t)lrint(amplitude * re + noise());
            xq[i] = (int16_t)lrint(amplitude * im + noise());
            double r = re * wr - im * wi;
            im = re * wi + im * wr;
            re = r;
        }
        double norm = sqrt(re * re + im * im);
        re /= norm; im /= norm;
        callbacks.StreamACbFn(xi, xq, &p, n, reset, context);
        reset = 0;
        sampleNum += n;
        /* Real pace: the next packet is due n / fs seconds after this one. */
        elapsed += n / fs;
        due.tv_sec = t0.tv_sec + (time_t)elapsed;
        due.tv_nsec = t0.tv_nsec + (long)((elapsed - (time_t)elapsed) * 1e9);
        if (due.tv_nsec >= 1000000000L) { due.tv_sec++; due.tv_nsec -= 1000000000L; }
        clock_nanosleep(CLOCK_MONOTONIC, TIMER_ABSTIME, &due, NULL);
    }
    free(xi);
    free(xq);
    return NULL;
}

int sdrplay_api_Init(void *dev, CallbackFnsT *cbFns, void *cbContext) {
    if (dev != &deviceParams) return fail(InvalidParam, "Init", "device not selected");
    if (running) return fail(AlreadyInitialised, "Init", "already initialised");
    if (devParams.fsFreq.fsHz <= 0) return fail(InvalidParam, "Init", "sample rate");
    const char *tone = getenv("SDRPLAY_STUB_TONE_HZ");
    haveTone = tone != NULL;
    toneHz = tone ? atof(tone) : 0;
    if (devParams.samplesPerPkt == 0) devParams.samplesPerPkt = 4032;
    callbacks = *cbFns;
    context = cbContext;
    take_effect();
    grChanged = rfChanged = fsChanged = 0;
    stopping = 0;
    if (pthread_create(&worker, NULL, stream, NULL) != 0) return fail(Fail, "Init", "no stream thread");
    running = 1;
    return Success;
}

int sdrplay_api_Uninit(void *dev) {
    if (dev != &deviceParams) return fail(InvalidParam, "Uninit", "device not selected");
    if (!running) return fail(NotInitialised, "Uninit", "not initialised");
    stopping = 1;
    pthread_join(worker, NULL);
    running = 0;
    return Success;
}

int sdrplay_api_Update(void *dev, int tuner, int reasonForUpdate, int reasonForUpdateExt1) {
    (void)tuner; (void)reasonForUpdate; (void)reasonForUpdateExt1;
    if (dev != &deviceParams) return fail(InvalidParam, "Update", "device not selected");
    if (!running) return fail(NotInitialised, "Update", "not initialised");
    take_effect();
    return Success;
}
