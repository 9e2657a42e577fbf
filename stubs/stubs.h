/* Helpers shared by the stand-ins in stubs/ for winmm.dll and midas11.dll: the clock, reading a
 * file, little-endian numbers and the chunks of a PCM WAV image. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>

static inline double now_ms(void)
{
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return t.tv_sec * 1000.0 + t.tv_nsec / 1e6;
}

static inline unsigned char *read_file(const char *name, long *size)
{
    FILE *f = name ? fopen(name, "rb") : NULL;
    unsigned char *data;
    if (!f) return NULL;
    fseek(f, 0, SEEK_END);
    *size = ftell(f);
    fseek(f, 0, SEEK_SET);
    data = malloc(*size + 1);
    if (fread(data, 1, *size, f) != (size_t)*size) { free(data); data = NULL; }
    fclose(f);
    return data;
}

static inline unsigned long le(const unsigned char *p, int n)
{
    unsigned long v = 0;
    while (n--) v = v << 8 | p[n];
    return v;
}

/* Size of the data chunk of a PCM WAV image of size bytes, with *fmt set to its format chunk, or
 * -1 when it is none. */
static inline long wav_data(const unsigned char *d, unsigned long size, const unsigned char **fmt)
{
    const unsigned char *p = d + 12;
    *fmt = NULL;
    if (size < 12 || memcmp(d, "RIFF", 4) || memcmp(d + 8, "WAVE", 4)) return -1;
    while (p + 8 <= d + size) {
        unsigned long len = le(p + 4, 4);
        if (!memcmp(p, "fmt ", 4) && len >= 16) {
            if (le(p + 8, 2) != 1) return -1;
            *fmt = p + 8;
        } else if (!memcmp(p, "data", 4) && *fmt) {
            return len;
        }
        p += 8 + len + (len & 1);
    }
    return -1;
}
