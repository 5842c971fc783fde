/*
 * Stand-in for the native BASS audio library (and its WMA and AAC add-ons), with the functions
 * that src/BASS.vb declares. Nothing is heard: a stream is a file opened with libsndfile, whose
 * length is given as 16-bit stereo at 44100 Hz and whose position runs with the clock while it
 * plays, at 176400 bytes a second.
 */
#include <sndfile.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>
#include <unistd.h>

#define BYTES_PER_SECOND 176400
#define MAX_STREAMS 256
#define BASS_ERROR_MEM 1
#define BASS_ERROR_FILEOPEN 2
#define BASS_ERROR_HANDLE 5
#define BASS_ERROR_FILEFORM 41

typedef struct {
    int used;
    int playing;
    int64_t length;   /* bytes */
    int64_t base;     /* position when the clock last started or stopped */
    double started;   /* seconds, while playing */
} stream;

static stream streams[MAX_STREAMS];
static int error_code = 0;

static double now(void)
{
    struct timespec ts;
    clock_gettime(CLOCK_MONOTONIC, &ts);
    return ts.tv_sec + ts.tv_nsec / 1e9;
}

static stream *find(uint32_t handle)
{
    if (handle == 0 || handle > MAX_STREAMS || !streams[handle - 1].used) {
        error_code = BASS_ERROR_HANDLE;
        return NULL;
    }
    error_code = 0;
    return &streams[handle - 1];
}

static int64_t position(stream *s)
{
    int64_t pos = s->base;
    if (s->playing)
        pos += (int64_t)((now() - s->started) * BYTES_PER_SECOND) & ~(int64_t)3;
    return pos < s->length ? pos : s->length;
}

int BASS_GetVersion(void) { return 0x02040000; }

int BASS_Init(int device, int freq, int flags, int win, int clsid) { return 1; }

int BASS_Free(void)
{
    memset(streams, 0, sizeof streams);
    return 1;
}

int BASS_ErrorGetCode(void) { return error_code; }

uint32_t BASS_StreamCreateFile(int mem, const char *filename, int64_t offset, int64_t length, int flags)
{
    char *path = strdup(filename);
    for (char *c = path; *c; c++)
        if (*c == '\\') *c = '/';
    SF_INFO info = {0};
    int readable = access(path, R_OK) == 0;
    SNDFILE *file = readable ? sf_open(path, SFM_READ, &info) : NULL;
    free(path);
    if (file == NULL) {
        error_code = readable ? BASS_ERROR_FILEFORM : BASS_ERROR_FILEOPEN;
        return 0;
    }
    sf_close(file);
    for (uint32_t i = 0; i < MAX_STREAMS; i++) {
        if (!streams[i].used) {
            streams[i] = (stream){.used = 1, .length = (int64_t)info.frames * 44100 / info.samplerate * 4};
            error_code = 0;
            return i + 1;
        }
    }
    error_code = BASS_ERROR_MEM;
    return 0;
}

uint32_t BASS_WMA_StreamCreateFile(int mem, const char *f, int64_t o, int64_t l, int flags) { return BASS_StreamCreateFile(mem, f, o, l, flags); }
uint32_t BASS_AAC_StreamCreateFile(int mem, const char *f, int64_t o, int64_t l, int flags) { return BASS_StreamCreateFile(mem, f, o, l, flags); }
uint32_t BASS_MP4_StreamCreateFile(int mem, const char *f, int64_t o, int64_t l, int flags) { return BASS_StreamCreateFile(mem, f, o, l, flags); }

int BASS_StreamFree(uint32_t handle)
{
    stream *s = find(handle);
    if (s) s->used = 0;
    return s != NULL;
}

int BASS_ChannelPlay(uint32_t handle, int restart)
{
    stream *s = find(handle);
    if (!s) return 0;
    s->base = restart ? 0 : position(s);
    s->started = now();
    s->playing = 1;
    return 1;
}

int BASS_ChannelStop(uint32_t handle)
{
    stream *s = find(handle);
    if (!s) return 0;
    s->base = position(s);
    s->playing = 0;
    return 1;
}

int BASS_ChannelIsActive(uint32_t handle)
{
    stream *s = find(handle);
    return s && s->playing && position(s) < s->length;
}

int64_t BASS_ChannelGetLength(uint32_t handle, int mode)
{
    stream *s = find(handle);
    return s ? s->length : -1;
}

int64_t BASS_ChannelGetPosition(uint32_t handle, int mode)
{
    stream *s = find(handle);
    return s ? position(s) : -1;
}

int BASS_ChannelSetPosition(uint32_t handle, int64_t pos, int mode)
{
    stream *s = find(handle);
    if (!s) return 0;
    s->base = pos < 0 ? 0 : pos > s->length ? s->length : pos;
    s->started = now();
    return 1;
}
