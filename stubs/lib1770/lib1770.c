/*
 * Stand-in for lib1770.dll, the ITU-R BS.1770 / EBU R128 loudness library that the volume
 * analysis (Tools > Volume Analysis, Media/ReplayGainAnalyser.vb) calls to measure files. It
 * measures for real: the samples are K-weighted (the two BS.1770 filters, for any sample rate),
 * the mean square is taken over 400 ms blocks every 100 ms, and the integrated loudness gates the
 * blocks at -70 LUFS and then 10 LU under their mean. The loudness range takes 3 s blocks every
 * 1 s, gated at -70 LUFS and 20 LU under their mean, from the 10th to the 95th percentile.
 * Each context holds "count" measurements; reading a track's loudness hands its blocks on to the
 * album and starts the next track. Built with gcc beside the player under the name lib1770.dll
 * (lib1770.targets), where Mono loads it.
 */
#include <math.h>
#include <stdlib.h>
#include <string.h>

#define MAX_CHANNELS 8
#define ABSOLUTE_GATE (-70.0)

typedef struct {
    double *values;
    size_t count, capacity;
} blocks_t;

typedef struct {
    double b[3], a[3];
} biquad_t;

typedef struct {
    double rate;
    int channels;
    biquad_t shelf, highpass;
    double state[MAX_CHANNELS][4]; /* x1 x2 y1 y2 of the shelf, then the high-pass keeps its own below */
    double hpState[MAX_CHANNELS][4];
    long stepFrames, frameInStep;
    double stepSum;                /* weighted sum of squares in the current 100 ms step */
    double steps[30];              /* the last 30 steps (3 s), newest at index (stepCount - 1) % 30 */
    long stepCount;
    blocks_t momentary, album, shortTerm;
} stats_t;

typedef struct {
    int count;
    stats_t *stats;
} context_t;

static void add_block(blocks_t *blocks, double energy)
{
    if (blocks->count == blocks->capacity) {
        blocks->capacity = blocks->capacity ? blocks->capacity * 2 : 256;
        blocks->values = (double *)realloc(blocks->values, blocks->capacity * sizeof(double));
    }
    blocks->values[blocks->count++] = energy;
}

static double loudness(double energy)
{
    return -0.691 + 10.0 * log10(energy);
}

/* The BS.1770 pre-filter (high shelf) and RLB filter (high-pass) for the sample rate. */
static void set_rate(stats_t *s, double rate, int channels)
{
    double f0 = 1681.974450955533, gain = 3.999843853973347, q = 0.7071752369554196;
    double k = tan(M_PI * f0 / rate), vh = pow(10.0, gain / 20.0), vb = pow(vh, 0.4996667741545416);
    double a0 = 1.0 + k / q + k * k;
    s->shelf.b[0] = (vh + vb * k / q + k * k) / a0;
    s->shelf.b[1] = 2.0 * (k * k - vh) / a0;
    s->shelf.b[2] = (vh - vb * k / q + k * k) / a0;
    s->shelf.a[1] = 2.0 * (k * k - 1.0) / a0;
    s->shelf.a[2] = (1.0 - k / q + k * k) / a0;
    f0 = 38.13547087602444;
    q = 0.5003270373238773;
    k = tan(M_PI * f0 / rate);
    s->highpass.b[0] = 1.0;
    s->highpass.b[1] = -2.0;
    s->highpass.b[2] = 1.0;
    s->highpass.a[1] = 2.0 * (k * k - 1.0) / (1.0 + k / q + k * k);
    s->highpass.a[2] = (1.0 - k / q + k * k) / (1.0 + k / q + k * k);
    s->rate = rate;
    s->channels = channels > MAX_CHANNELS ? MAX_CHANNELS : channels;
    s->stepFrames = (long)(rate / 10.0 + 0.5);
    memset(s->state, 0, sizeof(s->state));
    memset(s->hpState, 0, sizeof(s->hpState));
    s->frameInStep = 0;
    s->stepSum = 0.0;
    s->stepCount = 0;
}

static double filter(const biquad_t *f, double *st, double x)
{
    double y = f->b[0] * x + f->b[1] * st[0] + f->b[2] * st[1] - f->a[1] * st[2] - f->a[2] * st[3];
    st[1] = st[0];
    st[0] = x;
    st[3] = st[2];
    st[2] = y;
    return y;
}

/* Surround channels of a 5.1 layout weigh 1.41, its LFE nothing; every other channel 1. */
static double channel_weight(int channels, int channel)
{
    if (channels == 6 && channel == 3) return 0.0;
    if (channels == 6 && channel >= 4) return 1.41;
    return 1.0;
}

static void end_step(stats_t *s)
{
    int i;
    double sum;
    s->steps[s->stepCount % 30] = s->stepSum;
    s->stepCount++;
    s->stepSum = 0.0;
    s->frameInStep = 0;
    if (s->stepCount >= 4) {
        for (sum = 0.0, i = 0; i < 4; i++) sum += s->steps[(s->stepCount - 1 - i) % 30];
        add_block(&s->momentary, sum / (4.0 * s->stepFrames));
    }
    if (s->stepCount >= 30 && s->stepCount % 10 == 0) {
        for (sum = 0.0, i = 0; i < 30; i++) sum += s->steps[i];
        add_block(&s->shortTerm, sum / (30.0 * s->stepFrames));
    }
}

/* The gated mean loudness of the blocks: gated at -70 LUFS, then relativeGate LU under the mean. */
static double gated_loudness(const blocks_t *blocks, double relativeGate)
{
    size_t i, n = 0;
    double sum = 0.0, gate;
    for (i = 0; i < blocks->count; i++)
        if (loudness(blocks->values[i]) > ABSOLUTE_GATE) { sum += blocks->values[i]; n++; }
    if (n == 0) return ABSOLUTE_GATE;
    gate = loudness(sum / n) + relativeGate;
    for (sum = 0.0, n = 0, i = 0; i < blocks->count; i++)
        if (loudness(blocks->values[i]) > gate) { sum += blocks->values[i]; n++; }
    return n == 0 ? ABSOLUTE_GATE : loudness(sum / n);
}

static int compare_doubles(const void *a, const void *b)
{
    double x = *(const double *)a, y = *(const double *)b;
    return x < y ? -1 : x > y;
}

static void next_track(stats_t *s)
{
    size_t i;
    for (i = 0; i < s->momentary.count; i++) add_block(&s->album, s->momentary.values[i]);
    s->momentary.count = 0;
    s->shortTerm.count = 0;
    if (s->rate > 0) set_rate(s, s->rate, s->channels);
}

void *bs1770_ctx_open_default(int count)
{
    context_t *ctx = (context_t *)calloc(1, sizeof(context_t));
    ctx->count = count < 1 ? 1 : count;
    ctx->stats = (stats_t *)calloc(ctx->count, sizeof(stats_t));
    return ctx;
}

void bs1770_ctx_close(void *context)
{
    context_t *ctx = (context_t *)context;
    int i;
    if (ctx == NULL) return;
    for (i = 0; i < ctx->count; i++) {
        free(ctx->stats[i].momentary.values);
        free(ctx->stats[i].album.values);
        free(ctx->stats[i].shortTerm.values);
    }
    free(ctx->stats);
    free(ctx);
}

/* count frames of interleaved samples, channels to a frame. */
void bs1770_ctx_add_samples_i_f32(void *context, int index, double rate, int channels, const float *samples, int count)
{
    context_t *ctx = (context_t *)context;
    stats_t *s;
    int frame, ch;
    if (ctx == NULL || index < 0 || index >= ctx->count || channels < 1 || rate <= 0) return;
    s = &ctx->stats[index];
    if (s->rate != rate || s->channels != (channels > MAX_CHANNELS ? MAX_CHANNELS : channels)) set_rate(s, rate, channels);
    for (frame = 0; frame < count; frame++) {
        for (ch = 0; ch < s->channels; ch++) {
            double y = filter(&s->highpass, s->hpState[ch], filter(&s->shelf, s->state[ch], samples[frame * channels + ch]));
            s->stepSum += channel_weight(s->channels, ch) * y * y;
        }
        if (++s->frameInStep == s->stepFrames) end_step(s);
    }
}

double bs1770_ctx_track_lufs_r128(void *context, int index)
{
    context_t *ctx = (context_t *)context;
    double result;
    if (ctx == NULL || index < 0 || index >= ctx->count) return ABSOLUTE_GATE;
    result = gated_loudness(&ctx->stats[index].momentary, -10.0);
    next_track(&ctx->stats[index]);
    return result;
}

double bs1770_ctx_track_lufs(void *context, int index)
{
    return bs1770_ctx_track_lufs_r128(context, index);
}

double bs1770_ctx_album_lufs_r128(void *context, int index)
{
    context_t *ctx = (context_t *)context;
    if (ctx == NULL || index < 0 || index >= ctx->count) return ABSOLUTE_GATE;
    return gated_loudness(&ctx->stats[index].album, -10.0);
}

double bs1770_ctx_track_lra_default(void *context, int index)
{
    context_t *ctx = (context_t *)context;
    blocks_t *blocks;
    double *gated, sum = 0.0, gate, result;
    size_t i, n = 0, kept = 0;
    if (ctx == NULL || index < 0 || index >= ctx->count) return 0.0;
    blocks = &ctx->stats[index].shortTerm;
    for (i = 0; i < blocks->count; i++)
        if (loudness(blocks->values[i]) > ABSOLUTE_GATE) { sum += blocks->values[i]; n++; }
    if (n == 0) return 0.0;
    gate = loudness(sum / n) - 20.0;
    gated = (double *)malloc(blocks->count * sizeof(double));
    for (i = 0; i < blocks->count; i++)
        if (loudness(blocks->values[i]) > gate) gated[kept++] = loudness(blocks->values[i]);
    qsort(gated, kept, sizeof(double), compare_doubles);
    result = kept == 0 ? 0.0 : gated[(size_t)((kept - 1) * 0.95 + 0.5)] - gated[(size_t)((kept - 1) * 0.10 + 0.5)];
    free(gated);
    return result;
}
