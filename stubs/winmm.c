/* Stand-in for winmm.dll, which is Windows-only: the two functions that Media.vb calls.
 * mciSendStringA is a MIDI sequencer that reads Standard MIDI Files, works out their length from
 * the tempo events and runs the position with the clock; sndPlaySoundA reads PCM WAV headers and
 * plays each sound for its length. No sound reaches a device. Each call prints one line on stderr. */
#include "stubs.h"

#define MCIERR_UNRECOGNIZED_KEYWORD 259
#define MCIERR_UNRECOGNIZED_COMMAND 261
#define MCIERR_INVALID_DEVICE_NAME 263
#define MCIERR_FILE_NOT_FOUND 275
#define MCIERR_DUPLICATE_ALIAS 289
#define MCIERR_INVALID_FILE 296
#define SND_MEMORY 4
#define SND_LOOP 8
#define SND_NOSTOP 16

static unsigned long be(const unsigned char *p, int n)
{
    unsigned long v = 0;
    while (n--) v = v << 8 | *p++;
    return v;
}

/* ---- MIDI sequencer ---- */

struct tempo { unsigned long tick, usec; };

static int by_tick(const void *a, const void *b)
{
    unsigned long x = ((const struct tempo *)a)->tick, y = ((const struct tempo *)b)->tick;
    return x < y ? -1 : x > y;
}

static unsigned long var_len(const unsigned char **p, const unsigned char *end)
{
    unsigned long v = 0;
    while (*p < end) {
        unsigned char c = *(*p)++;
        v = v << 7 | (c & 0x7F);
        if (!(c & 0x80)) break;
    }
    return v;
}

/* Length of a Standard MIDI File in milliseconds, or -1 when it is none. */
static long midi_length(const unsigned char *d, long size)
{
    struct tempo *tempos = NULL;
    int ntempos = 0, division, ntracks, i;
    unsigned long last_tick = 0, tick, usec = 500000;
    const unsigned char *p;
    double ms = 0;
    if (size < 14 || memcmp(d, "MThd", 4) || be(d + 4, 4) < 6) return -1;
    ntracks = be(d + 10, 2);
    division = (short)be(d + 12, 2);
    p = d + 8 + be(d + 4, 4);
    for (i = 0; i < ntracks && p + 8 <= d + size; i++) {
        const unsigned char *end = p + 8 + be(p + 4, 4), *q = p + 8;
        unsigned char status = 0;
        if (memcmp(p, "MTrk", 4) || end > d + size) break;
        tick = 0;
        while (q < end) {
            tick += var_len(&q, end);
            if (q < end && *q & 0x80) status = *q++;
            if (status == 0xFF) {
                unsigned char type = *q++;
                unsigned long len = var_len(&q, end);
                if (type == 0x51 && len == 3) {
                    tempos = realloc(tempos, (ntempos + 1) * sizeof *tempos);
                    tempos[ntempos].tick = tick;
                    tempos[ntempos++].usec = be(q, 3);
                }
                q += len;
                if (type == 0x2F) break;
            } else if (status == 0xF0 || status == 0xF7) {
                unsigned long len = var_len(&q, end);
                q += len;
            } else {
                q += (status & 0xE0) == 0xC0 ? 1 : 2;
            }
        }
        if (tick > last_tick) last_tick = tick;
        p = end;
    }
    if (division < 0) {
        free(tempos);
        return (long)(last_tick * 1000.0 / (-(division >> 8) * (division & 0xFF)));
    }
    qsort(tempos, ntempos, sizeof *tempos, by_tick);
    tick = 0;
    for (i = 0; i < ntempos && tempos[i].tick < last_tick; i++) {
        ms += (tempos[i].tick - tick) * (usec / 1000.0) / division;
        tick = tempos[i].tick;
        usec = tempos[i].usec;
    }
    ms += (last_tick - tick) * (usec / 1000.0) / division;
    free(tempos);
    return (long)ms;
}

struct device { char alias[64]; long length, position; double started; int used, playing; };
static struct device devices[8];

static struct device *find(const char *alias)
{
    int i;
    for (i = 0; i < 8; i++)
        if (devices[i].used && !strcmp(devices[i].alias, alias)) return &devices[i];
    return NULL;
}

static long position(struct device *dev)
{
    if (dev->playing) {
        long pos = dev->position + (long)(now_ms() - dev->started);
        if (pos >= dev->length) {
            dev->playing = 0;
            dev->position = dev->length;
            return dev->length;
        }
        return pos;
    }
    return dev->position;
}

static int run(const char *command, char *ret, int retlen)
{
    char verb[16] = "", a[260] = "", b[64] = "", c[64] = "", d[64] = "";
    struct device *dev;
    sscanf(command, "%15s %259s %63s %63s %63s", verb, a, b, c, d);
    if (!strcmp(verb, "open")) {
        long size, length;
        unsigned char *data;
        int i;
        if (strcmp(b, "alias") || !*c) return MCIERR_UNRECOGNIZED_KEYWORD;
        if (find(c)) return MCIERR_DUPLICATE_ALIAS;
        if (!(data = read_file(a, &size))) return MCIERR_FILE_NOT_FOUND;
        length = midi_length(data, size);
        free(data);
        if (length < 0) return MCIERR_INVALID_FILE;
        for (i = 0; devices[i].used; i++)
            if (i == 7) return MCIERR_UNRECOGNIZED_COMMAND;
        memset(&devices[i], 0, sizeof devices[i]);
        strcpy(devices[i].alias, c);
        devices[i].length = length;
        devices[i].used = 1;
        return 0;
    }
    if (!(dev = find(a))) return MCIERR_INVALID_DEVICE_NAME;
    if (!strcmp(verb, "set")) {
        return strcmp(b, "time") || strcmp(c, "format") || strcmp(d, "milliseconds") ? MCIERR_UNRECOGNIZED_KEYWORD : 0;
    } else if (!strcmp(verb, "status")) {
        long value;
        if (!strcmp(b, "position")) value = position(dev);
        else if (!strcmp(b, "length")) value = dev->length;
        else return MCIERR_UNRECOGNIZED_KEYWORD;
        if (ret && retlen > 0) snprintf(ret, retlen, "%ld", value);
    } else if (!strcmp(verb, "seek")) {
        if (strcmp(b, "to")) return MCIERR_UNRECOGNIZED_KEYWORD;
        dev->playing = 0;
        dev->position = atol(c) < dev->length ? atol(c) : dev->length;
    } else if (!strcmp(verb, "play")) {
        dev->position = position(dev);
        dev->started = now_ms();
        dev->playing = 1;
    } else if (!strcmp(verb, "stop")) {
        dev->position = position(dev);
        dev->playing = 0;
    } else if (!strcmp(verb, "close")) {
        dev->used = 0;
    } else {
        return MCIERR_UNRECOGNIZED_COMMAND;
    }
    return 0;
}

int mciSendStringA(const char *command, char *ret, int retlen, int hwnd)
{
    int result = run(command ? command : "", ret, retlen);
    fprintf(stderr, "winmm: mciSendStringA(\"%s\", \"%s\", %d, %d) = %d\n", command,
            ret && retlen > 0 && !result ? ret : "", retlen, hwnd, result);
    return result;
}

/* ---- WAV sounds ---- */

/* Length in milliseconds of a PCM WAV image of size bytes, or -1 when it is none. */
static long wav_length(const unsigned char *d, unsigned long size)
{
    const unsigned char *fmt;
    long len = wav_data(d, size, &fmt);
    return len < 0 ? -1 : (long)(len * 1000.0 / le(fmt + 8, 4));
}

static double sound_ends;
static int sound_loops;

int sndPlaySoundA(const char *name, int flags)
{
    long length = -1, size;
    int result = 0;
    if (!(flags & SND_NOSTOP) || !(sound_loops || now_ms() < sound_ends)) {
        sound_loops = 0;
        sound_ends = 0;
        if (flags & SND_MEMORY) {
            const unsigned char *d = (const unsigned char *)name;
            if (name && !strncmp(name, "RIFF", 4)) length = wav_length(d, le(d + 4, 4) + 8);
        } else {
            unsigned char *data = read_file(name, &size);
            if (data) length = wav_length(data, size);
            free(data);
        }
        if (length >= 0) {
            sound_ends = now_ms() + length;
            sound_loops = (flags & SND_LOOP) != 0;
            result = 1;
        }
    }
    fprintf(stderr, "winmm: sndPlaySoundA(\"%s\", %d) = %d\n",
            name && !(flags & SND_MEMORY) ? name : "<memory>", flags, result);
    return result;
}
