/* Stand-in for midas11.dll, the MIDAS sound engine's Windows DLL: the 20 functions that Media.vb
 * calls, under their plain names (cMedia.dll.config maps the decorated ones). It keeps the engine's
 * state from startup to close, knows modules by their signature and WAV samples by their header,
 * and runs sample playback with the clock; nothing is mixed and no sound reaches a device. Each
 * call prints one line on stderr. */
#include <ctype.h>
#include "stubs.h"

#define RETURN(result, format, ...) do { int r = (result); \
    fprintf(stderr, "midas11: %s(" format ") = %d\n", __func__, ##__VA_ARGS__, r); return r; } while (0)

enum { NONE, STARTED, INITIALISED, BACKGROUND, CHANNELS };
static int stage, channels, options[14];

/* Modules, samples and what plays from them; a handle is an id, never given twice. */
enum kind { FREE, MODULE, MODULE_PLAY, SAMPLE, SAMPLE_PLAY };
struct object {
    enum kind kind;
    int id, parent, loop, channel, rate, volume, panning;
    double frames, played, since; /* frames played before the clock time since */
};
static struct object objects[64];
static int next_id = 1;

static int step(int from, int to)
{
    if (stage != from) return 0;
    stage = to;
    return 1;
}

static double played(struct object *o)
{
    return o->played + (now_ms() - o->since) / 1000 * o->rate;
}

static struct object *get(int id, enum kind kind)
{
    int i;
    for (i = 0; id && i < 64; i++) {
        struct object *o = &objects[i];
        if (o->kind != kind || o->id != id) continue;
        /* a sample that does not loop stops by itself once its frames have played */
        if (kind == SAMPLE_PLAY && !o->loop && played(o) >= o->frames) o->kind = FREE;
        return o->kind == FREE ? NULL : o;
    }
    return NULL;
}

static struct object *add(enum kind kind, int parent)
{
    int i;
    for (i = 0; i < 64; i++)
        if (objects[i].kind == FREE) {
            memset(&objects[i], 0, sizeof objects[i]);
            objects[i].kind = kind;
            objects[i].id = next_id++;
            objects[i].parent = parent;
            return &objects[i];
        }
    return NULL;
}

/* Frees a module or sample, or with kind FREE every play, and what plays from it. */
static void drop(struct object *o, enum kind kind)
{
    int i;
    for (i = 0; i < 64; i++)
        if (objects[i].kind != FREE && (o ? objects[i].parent == o->id : objects[i].kind == kind))
            objects[i].kind = FREE;
    if (o) o->kind = FREE;
}

int MIDASstartup(void) { RETURN(step(NONE, STARTED), ""); }

int MIDASsetOption(int option, int value)
{
    int ok = stage == STARTED && option > 0 && option < 14;
    if (ok) options[option] = value;
    RETURN(ok, "%d, %d", option, value);
}

int MIDASinit(void) { RETURN(step(STARTED, INITIALISED), ""); }

int MIDASstartBackgroundPlay(int pollRate) { RETURN(step(INITIALISED, BACKGROUND), "%d", pollRate); }

int MIDASopenChannels(int numChannels)
{
    int ok = numChannels > 0 && step(BACKGROUND, CHANNELS);
    if (ok) channels = numChannels;
    RETURN(ok, "%d", numChannels);
}

int MIDAScloseChannels(void)
{
    int ok = step(CHANNELS, BACKGROUND);
    if (ok) drop(NULL, MODULE_PLAY), drop(NULL, SAMPLE_PLAY);
    RETURN(ok, "");
}

int MIDASstopBackgroundPlay(void) { RETURN(step(BACKGROUND, INITIALISED), ""); }

int MIDASclose(void)
{
    int ok = step(INITIALISED, NONE);
    if (ok) memset(objects, 0, sizeof objects);
    RETURN(ok, "");
}

/* MOD, S3M and XM modules, known by their signatures. */
static int is_module(const unsigned char *d, long size)
{
    const unsigned char *mod = d + 1080;
    if (size >= 17 && !memcmp(d, "Extended Module: ", 17)) return 1;
    if (size >= 48 && !memcmp(d + 44, "SCRM", 4)) return 1;
    return size >= 1084 && (!memcmp(mod, "M.K.", 4) || !memcmp(mod, "M!K!", 4) || !memcmp(mod, "FLT", 3)
        || (isdigit(mod[0]) && !memcmp(mod + 1, "CHN", 3)) || (isdigit(mod[0]) && isdigit(mod[1]) && !memcmp(mod + 2, "CH", 2)));
}

int MIDASloadModule(const char *fileName)
{
    long size = 0;
    unsigned char *data = stage >= INITIALISED ? read_file(fileName, &size) : NULL;
    struct object *o = data && is_module(data, size) ? add(MODULE, 0) : NULL;
    free(data);
    RETURN(o ? o->id : 0, "\"%s\"", fileName);
}

int MIDASplayModule(int module, int loopSong)
{
    struct object *o = stage == CHANNELS && get(module, MODULE) ? add(MODULE_PLAY, module) : NULL;
    if (o) o->loop = loopSong, o->volume = 64;
    RETURN(o ? o->id : 0, "%d, %d", module, loopSong);
}

int MIDASsetMusicVolume(int playHandle, int volume)
{
    struct object *o = get(playHandle, MODULE_PLAY);
    if (o) o->volume = volume;
    RETURN(o != NULL, "%d, %d", playHandle, volume);
}

int MIDASstopModule(int playHandle)
{
    struct object *o = get(playHandle, MODULE_PLAY);
    if (o) o->kind = FREE;
    RETURN(o != NULL, "%d", playHandle);
}

int MIDASfreeModule(int module)
{
    struct object *o = get(module, MODULE);
    if (o) drop(o, FREE);
    RETURN(o != NULL, "%d", module);
}

/* PCM WAV samples, 8 or 16 bit, mono or stereo. */
int MIDASloadWaveSample(const char *fileName, int loopSample)
{
    long size = 0, len = -1;
    const unsigned char *fmt = NULL;
    unsigned char *data = stage >= INITIALISED ? read_file(fileName, &size) : NULL;
    struct object *o = NULL;
    if (data) len = wav_data(data, size, &fmt);
    if (len >= 0 && (le(fmt + 14, 2) == 8 || le(fmt + 14, 2) == 16) && (le(fmt + 2, 2) == 1 || le(fmt + 2, 2) == 2)
        && (o = add(SAMPLE, 0))) {
        o->frames = len / le(fmt + 12, 2);
        o->loop = loopSample != 0;
    }
    free(data);
    RETURN(o ? o->id : 0, "\"%s\", %d", fileName, loopSample);
}

int MIDASplaySample(int sample, int channel, int priority, int rate, int volume, int panning)
{
    struct object *s = get(sample, SAMPLE), *o = NULL;
    int i;
    if (s && stage == CHANNELS && channel >= 0 && channel < channels) {
        for (i = 0; i < 64; i++) /* a sample played on a channel ends what played there */
            if (objects[i].kind == SAMPLE_PLAY && objects[i].channel == channel) objects[i].kind = FREE;
        if ((o = add(SAMPLE_PLAY, sample))) {
            o->loop = s->loop;
            o->frames = s->frames;
            o->channel = channel;
            o->rate = rate;
            o->volume = volume;
            o->panning = panning;
            o->since = now_ms();
        }
    }
    RETURN(o ? o->id : 0, "%d, %d, %d, %d, %d, %d", sample, channel, priority, rate, volume, panning);
}

int MIDASstopSample(int playHandle)
{
    struct object *o = get(playHandle, SAMPLE_PLAY);
    if (o) o->kind = FREE;
    RETURN(o != NULL, "%d", playHandle);
}

int MIDASsetSampleVolume(int playHandle, int volume)
{
    struct object *o = get(playHandle, SAMPLE_PLAY);
    if (o) o->volume = volume;
    RETURN(o != NULL, "%d, %d", playHandle, volume);
}

int MIDASsetSamplePanning(int playHandle, int panning)
{
    struct object *o = get(playHandle, SAMPLE_PLAY);
    if (o) o->panning = panning;
    RETURN(o != NULL, "%d, %d", playHandle, panning);
}

int MIDASsetSampleRate(int playHandle, int rate)
{
    struct object *o = get(playHandle, SAMPLE_PLAY);
    if (o) o->played = played(o), o->since = now_ms(), o->rate = rate;
    RETURN(o != NULL, "%d, %d", playHandle, rate);
}

int MIDASfreeSample(int sample)
{
    struct object *o = get(sample, SAMPLE);
    if (o) drop(o, FREE);
    RETURN(o != NULL, "%d", sample);
}
