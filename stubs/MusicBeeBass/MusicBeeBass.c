/*
 * Stand-in for MusicBeeBass.dll, the audio engine's DSP add-on library that the player's
 * effects call (Media/Player.8.vb: Stereo Enhancer, Mono; Media/SoundStream.vb: Skip Silence's
 * silence remover, the stereo balance's pan). The engine stand-in (stubs/Bass) plays by the clock
 * and has no samples to process, so each effect here is accepted on its channel and answers a
 * handle of its own, and the silence remover's stream is the channel itself, which passes the
 * channel's audio on. Only the entry points the player calls. Built with gcc beside the player
 * under the name MusicBeeBass.dll (MusicBeeBass.targets), where Mono loads it.
 */
#include <stdint.h>

typedef uint8_t BOOL8;
static int nextDspHandle;

/* An effect on a channel: 0 for no channel, else a new DSP handle. */
static int AcceptDsp(int streamHandle) { return streamHandle ? __sync_add_and_fetch(&nextDspHandle, 1) : 0; }

BOOL8 DSP_StereoEnhancer_Load(const uint16_t *bassDll) { return 1; }
int DSP_StereoEnhancer_Initialise(int streamHandle, int priority) { return AcceptDsp(streamHandle); }
void DSP_StereoEnhancer_SetWideCoeff(double value) { }

BOOL8 DSP_DownmixMono_Load(const uint16_t *bassDll) { return 1; }
int DSP_DownmixMono_Initialise(int streamHandle, int priority) { return AcceptDsp(streamHandle); }

BOOL8 DSP_Pan_Load(const uint16_t *bassDll) { return 1; }
int DSP_Pan_Initialise(int streamHandle, int priority) { return AcceptDsp(streamHandle); }
void DSP_Pan_SetPan(float value) { }

/* The silence remover's handle carries its stream, the channel itself: nothing to buffer or free. */
BOOL8 DSP_SilenceRemover_Init(const uint16_t *bassDll) { return 1; }
void *DSP_SilenceRemover_CreateStream(int streamHandle, int sampleRate, int channelCount, int flags, float silenceThreshold, int intervalMs)
{
    return (void *)(intptr_t)streamHandle;
}
int DSP_SilenceRemover_GetStreamHandle(void *silenceDspInfo) { return (int)(intptr_t)silenceDspInfo; }
void DSP_SilenceRemover_Disable(void *silenceDspInfo) { }
void DSP_SilenceRemover_ResetBuffer(void *silenceDspInfo) { }
void DSP_SilenceRemover_Close(void *silenceDspInfo) { }
