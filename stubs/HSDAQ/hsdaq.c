/*
 * Stand-in for HSDAQ.dll, the device maker's native library, and for the data-acquisition device
 * behind it: neither can be had here. This is not the maker's code. It holds a simulated device
 * in-process, answers at loopback addresses (127.x.x.x) only and sends nothing over any network.
 * Built with gcc as libHSDAQ.so, which Mono loads for DllImport("HSDAQ.dll").
 *
 * The device: 8 analog inputs, each carrying a sine wave of its own frequency, amplitude and
 * phase; gain codes 0 to 3 with the input ranges +-10 V, 0-20 V, +-5 V and 0-10 V; a calibration
 * table; per-channel configuration; digital outputs that read back and inputs that nothing drives.
 * A scan is simulated lazily: each call brings it up to the present, so values arrive paced by
 * real time at the sample rate (scans per second). Every count is in values.
 *
 * The device's external trigger/clock input is wired to PWM channel 0 of the I-7088 that
 * stubs/PACNET stands in for; that stand-in hands its pulse trains over by HS_StandIn_PulseTrain.
 *
 * The data logger writes a scan into a log file of this stand-in's own format: a LogHeader, then
 * the values, as 16-bit ADC codes (file type 0) or as float volts (file type 1).
 */
#include <dirent.h>
#include <math.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <time.h>

typedef int BOOL;

enum {
    ERR_FUNCTION_NOT_SUPPORT = 0x13006,
    ERR_INVALID_HANDLE_VALUE = 0x1300a,
    ERR_INVALID_PARAMETER = 0x1300c,
    ERR_MEMORY_ALLOCATED = 0x1300e,
    ERR_DEVICE_OPEN_FAILED = 0x17006,
    ERR_IO_CHANNEL = 0x18004,
    ERR_IO_GAIN = 0x18005,
    ERR_IO_INT_MODE = 0x18006,
};

enum { MAX_CH = 8, CONFIG_CODES = 9, CONTINUOUS_CAPACITY = 1 << 22, PATH_CHARS = 512 };
enum { STATUS_SCANNING = 1, STATUS_DONE = 4, STATUS_OVERFLOW = 8 };
enum { LOG_WRITE_FAULT = 2, LOG_COMPLETE = 0x80 };

static const double range_low[] = { -10, 0, -5, 0 };
static const double range_high[] = { 10, 20, 5, 10 };

typedef struct {
    char magic[8];
    int32_t fileType, fileCount;
    int16_t chCnt, gain, trigMode, dataTransMethod, autoRun, unused;
    int32_t sampleRate;
    uint32_t targetCnt, count;
    uint16_t calGain[MAX_CH];
    int16_t calOffset[MAX_CH];
    char startTime[32], lastTime[32];
} LogHeader;

static const char LOG_MAGIC[8] = "HSDAQLOG";

typedef struct {
    FILE *file;
    LogHeader header;
    char path[4096];
} LogFile;

typedef struct {
    int alive;
    short chCnt, gain, trigMode;
    int sampleRate;
    uint32_t targetCnt;
    short dataTransMethod, autoRun;
    int config[CONFIG_CODES][MAX_CH];
    uint64_t dout;
    /* the analog threshold trigger */
    short trigMask, trigChCnt;
    unsigned char trigRange[MAX_CH];
    float trigLevel[MAX_CH], trigHyst[MAX_CH];
    /* the scan */
    int running;
    unsigned short status;
    double t0;
    uint64_t scansDone;
    float *ring;
    uint32_t capacity, head, count, total;
    uint64_t pulseBase;
    double edge;
    int triggered, armed[MAX_CH];
    /* the logger */
    FILE *log;
    LogHeader logHeader;
    uint32_t logStatus;
    double wallStart, lastT;
} Device;

/* The external input: pulse k (from 1) of the current train arrives at start + k / hz, up to
   pulses of them (all, where pulses < 0), until stop; before counts the earlier trains' pulses. */
static struct {
    uint64_t before;
    double start, stop, hz;
    int64_t pulses;
} wire;

static uint32_t last_error;
static Device **devices;
static int device_count;
static LogFile **logs;
static int log_count;
/* The last listing of HS_GetAllLogFiles, with each file's start time to sort by. */
static struct Listed {
    char startTime[32];
    char *path;
} *listed;
static int listed_count;

static BOOL fail(uint32_t code)
{
    last_error = code;
    return 0;
}

static double now(void)
{
    struct timespec ts;
    clock_gettime(CLOCK_MONOTONIC, &ts);
    return ts.tv_sec + ts.tv_nsec * 1e-9;
}

static Device *device(void *handle)
{
    for (int i = 0; i < device_count; i++)
        if (devices[i] == handle && devices[i]->alive)
            return devices[i];
    fail(ERR_INVALID_HANDLE_VALUE);
    return NULL;
}

/* Writes UTF-8 text as NUL-terminated UTF-16LE, at most max units with the NUL. */
static void wide(void *buffer, const char *text, int max)
{
    unsigned char *out = buffer;
    const unsigned char *s = (const unsigned char *)text;
    int n = 0;
    while (*s) {
        uint32_t c = *s++;
        int more = c >= 0xF0 ? 3 : c >= 0xE0 ? 2 : c >= 0xC0 ? 1 : 0;
        if (more)
            c &= 0x3F >> more;
        for (; more && (*s & 0xC0) == 0x80; more--)
            c = c << 6 | (*s++ & 0x3F);
        uint16_t units[2] = { (uint16_t)c, 0 };
        int k = 1;
        if (c >= 0x10000) {
            units[0] = 0xD800 + ((c - 0x10000) >> 10);
            units[1] = 0xDC00 + ((c - 0x10000) & 0x3FF);
            k = 2;
        }
        if (n + k >= max)
            break;
        for (int i = 0; i < k; i++, n++) {
            out[2 * n] = units[i] & 0xFF;
            out[2 * n + 1] = units[i] >> 8;
        }
    }
    out[2 * n] = out[2 * n + 1] = 0;
}

static double signal(int ch, double t)
{
    return (4.5 + 0.5 * ch) * sin(2 * M_PI * (ch + 1) * t + ch * M_PI / 4);
}

static float clip(double v, int gain)
{
    return (float)(v < range_low[gain] ? range_low[gain] : v > range_high[gain] ? range_high[gain] : v);
}

static uint64_t pulses_by(double t)
{
    double end = t < wire.stop ? t : wire.stop;
    if (wire.hz <= 0 || end <= wire.start)
        return wire.before;
    double k = floor((end - wire.start) * wire.hz);
    return wire.before + (uint64_t)(wire.pulses >= 0 && k > wire.pulses ? wire.pulses : k);
}

/* The time of the k-th pulse overall; one of an earlier train is taken as now, since every
   running scan is brought up to date when a train ends. */
static double pulse_time(uint64_t k)
{
    return k > wire.before ? wire.start + (k - wire.before) / wire.hz : now();
}

static void calibration(int ch, int gainCode, unsigned short *gain, short *offset)
{
    *gain = (unsigned short)(32768 + 37 * ch + 101 * gainCode);
    *offset = (short)(3 * ch - 7 + 2 * gainCode);
}

/* Local wall-clock time as text, to the millisecond. */
static void clock_text(double seconds, char *out, size_t size)
{
    time_t whole = (time_t)seconds;
    struct tm local;
    localtime_r(&whole, &local);
    size_t n = strftime(out, size, "%Y/%m/%d %H:%M:%S", &local);
    snprintf(out + n, size - n, ".%03d", (int)((seconds - whole) * 1000));
}

static void close_log(Device *d)
{
    if (!d->log)
        return;
    d->logHeader.count = d->total;
    clock_text(d->wallStart + (d->lastT - d->t0), d->logHeader.lastTime, sizeof d->logHeader.lastTime);
    if (fseek(d->log, 0, SEEK_SET) || fwrite(&d->logHeader, sizeof d->logHeader, 1, d->log) != 1)
        d->logStatus |= LOG_WRITE_FAULT;
    fclose(d->log);
    d->log = NULL;
}

static void reset(Device *d)
{
    close_log(d);
    free(d->ring);
    memset(d, 0, sizeof *d);
    d->alive = 1;
    d->chCnt = MAX_CH;
    d->sampleRate = 1000;
}

static void complete(Device *d)
{
    d->running = 0;
    d->status = STATUS_DONE;
    if (d->log && fflush(d->log))
        d->logStatus |= LOG_WRITE_FAULT;
}

/* Pre-trigger (mode 3) completes once triggered with a full buffer; other scans at targetCnt. */
static int done(const Device *d)
{
    if (d->trigMode == 3)
        return d->triggered && d->count >= d->capacity;
    return d->targetCnt && d->total >= d->targetCnt;
}

static void deliver(Device *d, float v, double t)
{
    if (d->log) {
        double low = range_low[d->gain], high = range_high[d->gain];
        uint16_t code = (uint16_t)lround((v - low) / (high - low) * 65535);
        if (d->logHeader.fileType == 0 ? fwrite(&code, sizeof code, 1, d->log) != 1 : fwrite(&v, sizeof v, 1, d->log) != 1) {
            d->logStatus |= LOG_WRITE_FAULT;
            return;
        }
        d->lastT = t;
    } else {
        if (d->count == d->capacity) {
            if (d->trigMode != 3) {
                d->status |= STATUS_OVERFLOW;
                return;
            }
            /* pre-trigger keeps the newest values */
            d->head = (d->head + 1) % d->capacity;
            d->count--;
        }
        d->ring[(d->head + d->count++) % d->capacity] = v;
    }
    d->total++;
    if (done(d))
        complete(d);
}

static void scan(Device *d, double t)
{
    float v[MAX_CH];
    for (int ch = 0; ch < d->chCnt; ch++)
        v[ch] = clip(signal(ch, t), d->gain);
    if (d->trigMode == 3 && t >= d->edge)
        d->triggered = 1;
    /* negative threshold: a masked channel falls through its level after being above level + hysteresis */
    for (int ch = 0; d->trigMode == 6 && !d->triggered && ch < d->chCnt && ch < d->trigChCnt; ch++) {
        if (!(d->trigMask >> ch & 1))
            continue;
        if (v[ch] > d->trigLevel[ch] + d->trigHyst[ch])
            d->armed[ch] = 1;
        else if (d->armed[ch] && v[ch] <= d->trigLevel[ch])
            d->triggered = 1;
    }
    if (d->trigMode == 6 && !d->triggered)
        return;
    if (done(d)) {
        complete(d);
        return;
    }
    for (int ch = 0; ch < d->chCnt && d->running; ch++)
        deliver(d, v[ch], t);
}

/* Brings the running scan up to the present. */
static void advance(Device *d)
{
    if (!d->running)
        return;
    double t = now();
    if (d->trigMode == 1) {
        /* external clock: each pulse clocks one scan */
        uint64_t pulses = pulses_by(t) - d->pulseBase;
        for (; d->running && d->scansDone < pulses; d->scansDone++)
            scan(d, pulse_time(d->pulseBase + d->scansDone + 1));
        return;
    }
    if (d->trigMode == 3 && isinf(d->edge) && pulses_by(t) > d->pulseBase)
        d->edge = pulse_time(d->pulseBase + 1);
    uint64_t due = (uint64_t)((t - d->t0) * d->sampleRate);
    for (; d->running && d->scansDone < due; d->scansDone++)
        scan(d, d->t0 + (double)d->scansDone / d->sampleRate);
}

/* Starts a train of pulses at hz (pulses < 0: endless), or ends the train where hz <= 0. */
void HS_StandIn_PulseTrain(double hz, int64_t pulses)
{
    /* the scans running now see every pulse of the train that ends here */
    for (int i = 0; i < device_count; i++)
        if (devices[i]->alive)
            advance(devices[i]);
    double t = now();
    wire.before = pulses_by(t);
    wire.start = t;
    wire.stop = hz > 0 ? INFINITY : t;
    wire.hz = hz;
    wire.pulses = pulses;
}

static void stop(Device *d)
{
    d->running = 0;
    d->status = 0;
}

int HS_GetSDKVersion(void *version)
{
    wide(version, "1.0 stand-in", 16);
    return 1;
}

void HS_GetFirmwareVersion(void *handle, void *version)
{
    if (device(handle))
        wide(version, "stand-in firmware 1.0", 64);
}

BOOL HS_GetHWFirmwareVersion(void *handle, void *version)
{
    if (!device(handle))
        return 0;
    wide(version, "stand-in hardware 1.0", 64);
    return 1;
}

BOOL HS_GetModelName(void *handle, void *name)
{
    if (!device(handle))
        return 0;
    wide(name, "simulated device (stand-in)", 64);
    return 1;
}

void *HS_Device_Create(const char *connection)
{
    unsigned a, b, c, e;
    char rest;
    if (sscanf(connection, "%u.%u.%u.%u%c", &a, &b, &c, &e, &rest) != 4 || a != 127 || b > 255 || c > 255 || e > 255) {
        fail(ERR_DEVICE_OPEN_FAILED);
        return NULL;
    }
    Device *d = calloc(1, sizeof *d);
    Device **grown = realloc(devices, (device_count + 1) * sizeof *devices);
    if (!d || !grown) {
        free(d);
        fail(ERR_MEMORY_ALLOCATED);
        return NULL;
    }
    devices = grown;
    devices[device_count++] = d;
    reset(d);
    return d;
}

BOOL HS_Device_Release(void *handle)
{
    Device *d = device(handle);
    if (!d)
        return 0;
    reset(d);
    d->alive = 0;
    return 1;
}

void HS_Reboot(void *handle)
{
    Device *d = device(handle);
    if (d)
        reset(d);
}

uint32_t HS_GetLastError(void)
{
    return last_error;
}

BOOL HS_SetAIScanParam(void *handle, short chCnt, short gain, short trigMode, int sampleRate, uint32_t targetCnt,
                       short dataTransMethod, short autoRun)
{
    Device *d = device(handle);
    if (!d)
        return 0;
    if (chCnt < 1 || chCnt > MAX_CH || sampleRate <= 0)
        return fail(ERR_INVALID_PARAMETER);
    if (gain < 0 || gain > 3)
        return fail(ERR_IO_GAIN);
    if (trigMode != 0 && trigMode != 1 && trigMode != 3 && trigMode != 6)
        return fail(ERR_IO_INT_MODE);
    d->chCnt = chCnt;
    d->gain = gain;
    d->trigMode = trigMode;
    d->sampleRate = sampleRate;
    d->targetCnt = targetCnt;
    d->dataTransMethod = dataTransMethod;
    d->autoRun = autoRun;
    return 1;
}

BOOL HS_GetAIScanParam(void *handle, short *chCnt, short *gain, short *trigMode, int *sampleRate, uint32_t *targetCnt,
                       short *dataTransMethod, short *autoRun)
{
    Device *d = device(handle);
    if (!d)
        return 0;
    *chCnt = d->chCnt;
    *gain = d->gain;
    *trigMode = d->trigMode;
    *sampleRate = d->sampleRate;
    *targetCnt = d->targetCnt;
    *dataTransMethod = d->dataTransMethod;
    *autoRun = d->autoRun;
    return 1;
}

static BOOL start(Device *d)
{
    uint32_t capacity = d->targetCnt ? d->targetCnt : CONTINUOUS_CAPACITY;
    float *ring = realloc(d->ring, capacity * sizeof *ring);
    if (!ring)
        return fail(ERR_MEMORY_ALLOCATED);
    d->ring = ring;
    d->capacity = capacity;
    d->head = d->count = d->total = 0;
    d->scansDone = 0;
    d->t0 = now();
    d->pulseBase = pulses_by(d->t0);
    d->edge = INFINITY;
    d->triggered = 0;
    memset(d->armed, 0, sizeof d->armed);
    d->running = 1;
    d->status = STATUS_SCANNING;
    return 1;
}

BOOL HS_StartAIScan(void *handle)
{
    Device *d = device(handle);
    return d && start(d);
}

BOOL HS_StopAIScan(void *handle)
{
    Device *d = device(handle);
    if (!d)
        return 0;
    stop(d);
    return 1;
}

BOOL HS_GetAIBufferStatus(void *handle, unsigned short *status, uint32_t *count)
{
    Device *d = device(handle);
    if (!d)
        return 0;
    advance(d);
    *status = d->status;
    *count = d->count;
    return 1;
}

/* Hands over up to count of the oldest unread values. */
uint32_t HS_GetAIBuffer(void *handle, float *buffer, uint32_t count)
{
    Device *d = device(handle);
    if (!d)
        return 0;
    advance(d);
    uint32_t n = count < d->count ? count : d->count;
    for (uint32_t i = 0; i < n; i++)
        buffer[i] = d->ring[(d->head + i) % d->capacity];
    if (n) {
        d->head = (d->head + n) % d->capacity;
        d->count -= n;
    }
    return n;
}

BOOL HS_GetTotalSamplingStatus(void *handle, uint32_t *total, uint32_t *status)
{
    Device *d = device(handle);
    if (!d)
        return 0;
    advance(d);
    *total = d->total;
    *status = d->logStatus | (d->targetCnt && d->total >= d->targetCnt ? LOG_COMPLETE : 0);
    return 1;
}

BOOL HS_SetAIAnalogTriggerParam(void *handle, short chMask, const unsigned char *ranges, const float *levels,
                                const float *hysteresis, short chCnt, uint32_t delayCount, uint32_t scans, int reserved)
{
    Device *d = device(handle);
    if (!d)
        return 0;
    if (chCnt < 1 || chCnt > MAX_CH)
        return fail(ERR_INVALID_PARAMETER);
    d->trigMask = chMask;
    d->trigChCnt = chCnt;
    for (int ch = 0; ch < chCnt; ch++) {
        d->trigRange[ch] = ranges[ch];
        d->trigLevel[ch] = levels[ch];
        d->trigHyst[ch] = hysteresis[ch];
    }
    return 1;
}

/* The simulated device's calibration table, per channel and gain code. */
BOOL HS_ReadGainOffset(void *handle, int ch, int gainCode, unsigned short *gain, short *offset)
{
    if (!device(handle))
        return 0;
    if (ch < 0 || ch >= MAX_CH)
        return fail(ERR_IO_CHANNEL);
    if (gainCode < 0 || gainCode > 3)
        return fail(ERR_IO_GAIN);
    calibration(ch, gainCode, gain, offset);
    return 1;
}

BOOL HS_SetConfig(void *handle, int code, int ch, int value)
{
    Device *d = device(handle);
    if (!d)
        return 0;
    if (code < 0 || code >= CONFIG_CODES || ch < 0 || ch >= MAX_CH)
        return fail(ERR_INVALID_PARAMETER);
    d->config[code][ch] = value;
    return 1;
}

BOOL HS_GetConfig(void *handle, int code, int ch, int *value)
{
    Device *d = device(handle);
    if (!d)
        return 0;
    if (code < 0 || code >= CONFIG_CODES || ch < 0 || ch >= MAX_CH)
        return fail(ERR_INVALID_PARAMETER);
    *value = d->config[code][ch];
    return 1;
}

BOOL HS_ReadDIO(void *handle, uint64_t *di, uint64_t *dout)
{
    Device *d = device(handle);
    if (!d)
        return 0;
    *di = 0;
    *dout = d->dout;
    return 1;
}

BOOL HS_WriteDO(void *handle, uint64_t value)
{
    Device *d = device(handle);
    if (!d)
        return 0;
    d->dout = value;
    return 1;
}

/* Starts a scan as HS_StartAIScan would and writes its values into a new log file in folder.
   fileCount is recorded in the file, nothing more. */
BOOL HS_StartLogger(void *handle, const char *folder, int fileCount, int fileType)
{
    Device *d = device(handle);
    if (!d)
        return 0;
    if (fileType != 0 && fileType != 1)
        return fail(ERR_INVALID_PARAMETER);
    close_log(d);
    struct timespec wall;
    clock_gettime(CLOCK_REALTIME, &wall);
    LogHeader *h = &d->logHeader;
    memset(h, 0, sizeof *h);
    memcpy(h->magic, LOG_MAGIC, sizeof h->magic);
    h->fileType = fileType;
    h->fileCount = fileCount;
    h->chCnt = d->chCnt;
    h->gain = d->gain;
    h->trigMode = d->trigMode;
    h->dataTransMethod = d->dataTransMethod;
    h->autoRun = d->autoRun;
    h->sampleRate = d->sampleRate;
    h->targetCnt = d->targetCnt;
    for (int ch = 0; ch < MAX_CH; ch++)
        calibration(ch, d->gain, &h->calGain[ch], &h->calOffset[ch]);
    d->wallStart = wall.tv_sec + wall.tv_nsec * 1e-9;
    clock_text(d->wallStart, h->startTime, sizeof h->startTime);
    char stamp[32], path[4096];
    strftime(stamp, sizeof stamp, "%Y%m%d_%H%M%S", localtime(&wall.tv_sec));
    for (int n = 0; !d->log && n < 1000; n++) {
        snprintf(path, sizeof path, "%s/AI_%s_%03ld_%d.log", folder, stamp, wall.tv_nsec / 1000000, n);
        d->log = fopen(path, "wbx");
    }
    if (!d->log)
        return fail(ERR_INVALID_PARAMETER);
    d->logStatus = 0;
    int written = fwrite(h, sizeof *h, 1, d->log) == 1;
    if (!written || !start(d)) {
        fclose(d->log);
        d->log = NULL;
        remove(path);
        return written ? 0 : fail(ERR_INVALID_PARAMETER);
    }
    d->lastT = d->t0;
    return 1;
}

/* Ends the scan and closes the file, so that it records its final count. */
BOOL HS_StopLogger(void *handle)
{
    Device *d = device(handle);
    if (!d)
        return 0;
    advance(d);
    close_log(d);
    stop(d);
    return 1;
}

static int read_header(const char *path, LogHeader *h, FILE **keep)
{
    FILE *f = fopen(path, "rb");
    if (!f)
        return 0;
    int ok = fread(h, sizeof *h, 1, f) == 1 && !memcmp(h->magic, LOG_MAGIC, sizeof h->magic);
    if (ok && keep)
        *keep = f;
    else
        fclose(f);
    return ok;
}

static int oldest_first(const void *a, const void *b)
{
    const struct Listed *x = a, *y = b;
    int c = strcmp(x->startTime, y->startTime);
    return c ? c : strcmp(x->path, y->path);
}

/* Lists the log files of fileType in folder, oldest first, for HS_LogFile_Open_byIndex. */
int HS_GetAllLogFiles(const char *folder, int fileType)
{
    for (int i = 0; i < listed_count; i++)
        free(listed[i].path);
    listed_count = 0;
    DIR *dir = opendir(folder);
    if (!dir)
        return fail(ERR_INVALID_PARAMETER);
    struct dirent *entry;
    while ((entry = readdir(dir))) {
        char path[4096];
        struct stat st;
        LogHeader h;
        snprintf(path, sizeof path, "%s/%s", folder, entry->d_name);
        if (stat(path, &st) || !S_ISREG(st.st_mode) || !read_header(path, &h, NULL) || h.fileType != fileType)
            continue;
        struct Listed *grown = realloc(listed, (listed_count + 1) * sizeof *listed);
        if (!grown)
            break;
        listed = grown;
        memcpy(listed[listed_count].startTime, h.startTime, sizeof h.startTime);
        listed[listed_count++].path = strdup(path);
    }
    closedir(dir);
    qsort(listed, listed_count, sizeof *listed, oldest_first);
    return listed_count;
}

void *HS_LogFile_Open_byIndex(int index, void *path)
{
    LogFile *log = calloc(1, sizeof *log);
    LogFile **grown = realloc(logs, (log_count + 1) * sizeof *logs);
    if (grown)
        logs = grown;
    if (index < 0 || index >= listed_count || !log || !grown || !read_header(listed[index].path, &log->header, &log->file)) {
        free(log);
        fail(ERR_INVALID_PARAMETER);
        return NULL;
    }
    snprintf(log->path, sizeof log->path, "%s", listed[index].path);
    wide(path, log->path, PATH_CHARS);
    logs[log_count++] = log;
    return log;
}

static LogFile *log_file(void *handle)
{
    for (int i = 0; i < log_count; i++)
        if (logs[i] == handle)
            return logs[i];
    fail(ERR_INVALID_HANDLE_VALUE);
    return NULL;
}

BOOL HS_LogFile_Close(void *handle)
{
    LogFile *log = log_file(handle);
    if (!log)
        return 0;
    for (int i = 0; i < log_count; i++)
        if (logs[i] == log)
            logs[i] = logs[--log_count];
    fclose(log->file);
    free(log);
    return 1;
}

BOOL HS_GetLogFile_AIScanConfigInfo(void *handle, short *chCnt, short *gain, short *trigMode, int *sampleRate,
                                    short *dataTransMethod, short *autoRun)
{
    LogFile *log = log_file(handle);
    if (!log)
        return 0;
    *chCnt = log->header.chCnt;
    *gain = log->header.gain;
    *trigMode = log->header.trigMode;
    *sampleRate = log->header.sampleRate;
    *dataTransMethod = log->header.dataTransMethod;
    *autoRun = log->header.autoRun;
    return 1;
}

/* The calibration that the file holds, for the scan's gain. */
BOOL HS_GetLogFile_GainOffset(void *handle, int ch, int gainCode, unsigned short *gain, short *offset)
{
    LogFile *log = log_file(handle);
    if (!log)
        return 0;
    if (ch < 0 || ch >= MAX_CH)
        return fail(ERR_IO_CHANNEL);
    if (gainCode != log->header.gain)
        return fail(ERR_IO_GAIN);
    *gain = log->header.calGain[ch];
    *offset = log->header.calOffset[ch];
    return 1;
}

BOOL HS_GetLogFileInfo(void *handle, void *name, uint32_t *size, int *fileType, int *dataTransMethod)
{
    LogFile *log = log_file(handle);
    struct stat st;
    if (!log || fstat(fileno(log->file), &st))
        return 0;
    const char *base = strrchr(log->path, '/');
    wide(name, base ? base + 1 : log->path, PATH_CHARS);
    *size = (uint32_t)st.st_size;
    *fileType = log->header.fileType;
    *dataTransMethod = log->header.dataTransMethod;
    return 1;
}

BOOL HS_GetLogFile_AIScanSampleInfo(void *handle, uint32_t *count, void *dataTime, void *startTime)
{
    LogFile *log = log_file(handle);
    if (!log)
        return 0;
    *count = log->header.count;
    wide(dataTime, log->header.lastTime, 64);
    wide(startTime, log->header.startTime, 64);
    return 1;
}

/* Reads up to count values of size bytes from index start of a log file of fileType. */
static uint32_t read_values(void *handle, int fileType, uint32_t start, uint32_t count, void *data, size_t size)
{
    LogFile *log = log_file(handle);
    if (!log)
        return 0;
    if (log->header.fileType != fileType)
        return fail(ERR_FUNCTION_NOT_SUPPORT);
    if (start >= log->header.count)
        return 0;
    if (count > log->header.count - start)
        count = log->header.count - start;
    if (fseek(log->file, (long)(sizeof log->header + (size_t)start * size), SEEK_SET))
        return 0;
    return (uint32_t)fread(data, size, count, log->file);
}

uint32_t HS_GetLogFile_AIData(void *handle, uint32_t start, uint32_t count, float *data)
{
    return read_values(handle, 1, start, count, data, sizeof *data);
}

/* The codes are kept as 16 bits and widened in place, from the last. */
uint32_t HS_GetLogFile_AIDataHex(void *handle, uint32_t start, uint32_t count, int *data)
{
    uint32_t n = read_values(handle, 0, start, count, data, sizeof(uint16_t));
    for (uint32_t i = n; i-- > 0;)
        data[i] = ((uint16_t *)data)[i];
    return n;
}
