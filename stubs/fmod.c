/* Stand-in for FMOD 3's fmod.dll, built as libfmod.so for Mono. It exports only the entry points
 * that src/FMod.vb declares. It makes no sound: a stream is a file that libsndfile can read, its
 * length is the file's real length, and its played time runs on the monotonic clock, less the
 * time paused, up to that length. */
#include <stdlib.h>
#include <time.h>
#include <sndfile.h>

enum { ERR_NONE = 0, ERR_UNINITIALIZED = 2, ERR_FILE_NOTFOUND = 9, ERR_FILE_FORMAT = 10,
       ERR_INVALID_PARAM = 14, ERR_CHANNEL_ALLOC = 16 };
#define MAX_CHANNELS 256

typedef struct {
    int length_ms, channel, paused;
    double started, paused_at, paused_total;
} stream_t;

static int initialized, error, channels;
static stream_t *playing[MAX_CHANNELS];
static unsigned int alloced, max_alloced;

static double now_ms(void)
{
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return t.tv_sec * 1000.0 + t.tv_nsec / 1e6;
}

signed char FSOUND_Init(int mixrate, int maxsoftwarechannels, unsigned int flags)
{
    (void)mixrate; (void)flags;
    if (maxsoftwarechannels < 1 || maxsoftwarechannels > MAX_CHANNELS) { error = ERR_INVALID_PARAM; return 0; }
    channels = maxsoftwarechannels;
    initialized = 1;
    error = ERR_NONE;
    return 1;
}

void FSOUND_Close(void) { initialized = 0; }

int FSOUND_GetError(void) { return error; }

stream_t *FSOUND_Stream_Open(const char *name, unsigned int mode, int offset, int length)
{
    (void)mode; (void)offset; (void)length;
    if (!initialized) { error = ERR_UNINITIALIZED; return NULL; }
    SF_INFO info = {0};
    SNDFILE *f = sf_open(name, SFM_READ, &info);
    if (!f) { error = sf_error(NULL) == SF_ERR_SYSTEM ? ERR_FILE_NOTFOUND : ERR_FILE_FORMAT; return NULL; }
    sf_close(f);
    stream_t *s = calloc(1, sizeof *s);
    s->length_ms = (int)(info.frames * 1000 / info.samplerate);
    s->channel = -1;
    alloced += sizeof *s;
    if (alloced > max_alloced) max_alloced = alloced;
    error = ERR_NONE;
    return s;
}

int FSOUND_Stream_Play(int channel, stream_t *s)
{
    if (!s || channel < -1 || channel >= channels) { error = ERR_INVALID_PARAM; return -1; }
    if (channel == -1)
        for (channel = 0; channel < channels && playing[channel]; channel++) {}
    if (channel == channels) { error = ERR_CHANNEL_ALLOC; return -1; }
    if (playing[channel]) playing[channel]->channel = -1;
    playing[channel] = s;
    s->channel = channel;
    s->started = now_ms();
    s->paused = 0;
    s->paused_total = 0;
    return channel;
}

signed char FSOUND_Stream_Stop(stream_t *s)
{
    if (!s) { error = ERR_INVALID_PARAM; return 0; }
    if (s->channel >= 0) playing[s->channel] = NULL;
    s->channel = -1;
    return 1;
}

signed char FSOUND_Stream_Close(stream_t *s)
{
    if (!FSOUND_Stream_Stop(s)) return 0;
    alloced -= sizeof *s;
    free(s);
    return 1;
}

int FSOUND_Stream_GetLengthMs(stream_t *s) { return s ? s->length_ms : 0; }

int FSOUND_Stream_GetTime(stream_t *s)
{
    if (!s || s->channel < 0) return 0;
    double t = (s->paused ? s->paused_at : now_ms()) - s->started - s->paused_total;
    return t > s->length_ms ? s->length_ms : (int)t;
}

signed char FSOUND_SetPaused(int channel, signed char paused)
{
    stream_t *s = channel >= 0 && channel < channels ? playing[channel] : NULL;
    if (!s) { error = ERR_INVALID_PARAM; return 0; }
    if (paused && !s->paused) s->paused_at = now_ms();
    if (!paused && s->paused) s->paused_total += now_ms() - s->paused_at;
    s->paused = paused != 0;
    return 1;
}

int FSOUND_GetDriver(void) { return 0; }

const char *FSOUND_GetDriverName(int id) { return id == 0 ? "No sound (FMOD 3 stand-in)" : NULL; }

float FSOUND_GetCPUUsage(void) { return 0; }

void FSOUND_GetMemoryStats(unsigned int *currentalloced, unsigned int *maxalloced)
{
    if (currentalloced) *currentalloced = alloced;
    if (maxalloced) *maxalloced = max_alloced;
}
