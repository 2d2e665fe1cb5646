/* Stand-in for HekkusSS.dll, the native sound engine (Mono loads it as libHekkusSS.so). There is
 * no sound device here, so nothing is heard: the engine keeps the real state of what it was asked
 * to open, load and play, and answers from it. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>

#define MAX_CHANNELS 64

typedef struct { unsigned volume; int loop; int loaded; unsigned channels; } Module;
typedef struct { unsigned volume; int loop; int loaded; long long length_ms; } SoundFX;
typedef struct { SoundFX *fx; long long started_ms; } Channel;

typedef struct {
    int open, stereo, suspended, sfx_paused, mod_paused;
    unsigned freqmix, max_mod, max_sfx, volume_sfx, volume_mod;
    long long sfx_paused_at;
    Module *mod;
    Channel sfx[MAX_CHANNELS];
} Sound;

static long long now_ms(void)
{
    struct timespec ts;
    clock_gettime(CLOCK_MONOTONIC, &ts);
    return (long long)ts.tv_sec * 1000 + ts.tv_nsec / 1000000;
}

/* Frees the channels of non-looping effects whose length has passed. */
static void expire(Sound *s)
{
    long long t = s->sfx_paused ? s->sfx_paused_at : now_ms();
    unsigned i;
    for (i = 0; i < s->max_sfx; i++)
        if (s->sfx[i].fx && !s->sfx[i].fx->loop && t - s->sfx[i].started_ms >= s->sfx[i].fx->length_ms)
            s->sfx[i].fx = NULL;
}

static void stop_all(Sound *s)
{
    memset(s->sfx, 0, sizeof s->sfx);
    s->mod = NULL;
}

void *Sound_Create(void *hinst) { (void)hinst; return calloc(1, sizeof(Sound)); }
unsigned Sound_Destroy(void *p) { free(p); return 1; }

int Sound_openEx(Sound *s, unsigned freqmix, unsigned maxmod, unsigned maxsfx, int stereo)
{
    if (s->open || !freqmix) return 0;
    s->open = 1;
    s->freqmix = freqmix;
    s->stereo = stereo;
    s->max_mod = maxmod > MAX_CHANNELS ? MAX_CHANNELS : maxmod;
    s->max_sfx = maxsfx > MAX_CHANNELS ? MAX_CHANNELS : maxsfx;
    s->volume_sfx = s->volume_mod = 64;
    s->suspended = s->sfx_paused = s->mod_paused = 0;
    stop_all(s);
    return 1;
}

int Sound_open(Sound *s, unsigned freqmix, int stereo) { return Sound_openEx(s, freqmix, 32, 8, stereo); }

int Sound_close(Sound *s)
{
    if (!s->open) return 0;
    stop_all(s);
    s->open = 0;
    return 1;
}

void Sound_suspend(Sound *s) { s->suspended = 1; }
void Sound_resume(Sound *s) { s->suspended = 0; }

unsigned Sound_maxChannelMod(Sound *s) { return s->open ? s->max_mod : 0; }
unsigned Sound_maxChannelSFX(Sound *s) { return s->open ? s->max_sfx : 0; }

unsigned Sound_playingChannelMod(Sound *s)
{
    if (!s->mod || s->mod_paused) return 0;
    return s->mod->channels < s->max_mod ? s->mod->channels : s->max_mod;
}

unsigned Sound_playingChannelSFX(Sound *s)
{
    unsigned i, n = 0;
    if (s->sfx_paused) return 0;
    expire(s);
    for (i = 0; i < s->max_sfx; i++)
        if (s->sfx[i].fx) n++;
    return n;
}

unsigned Sound_playSFX(Sound *s, SoundFX *fx)
{
    unsigned i;
    if (!s->open || !fx || !fx->loaded) return (unsigned)-1;
    expire(s);
    for (i = 0; i < s->max_sfx; i++) {
        if (!s->sfx[i].fx) {
            s->sfx[i].fx = fx;
            s->sfx[i].started_ms = s->sfx_paused ? s->sfx_paused_at : now_ms();
            return i;
        }
    }
    return (unsigned)-1;
}

void Sound_stopSFX(Sound *s, unsigned chl)
{
    if (chl < s->max_sfx) s->sfx[chl].fx = NULL;
}

void Sound_pauseSFX(Sound *s)
{
    if (s->sfx_paused) return;
    s->sfx_paused = 1;
    s->sfx_paused_at = now_ms();
}

void Sound_resumeSFX(Sound *s)
{
    unsigned i;
    long long paused_for;
    if (!s->sfx_paused) return;
    paused_for = now_ms() - s->sfx_paused_at;
    for (i = 0; i < s->max_sfx; i++)
        s->sfx[i].started_ms += paused_for;
    s->sfx_paused = 0;
}

unsigned Sound_playMod(Sound *s, Module *mod)
{
    if (!s->open || !mod || !mod->loaded) return 0;
    s->mod = mod;
    s->mod_paused = 0;
    return Sound_playingChannelMod(s);
}

void Sound_stopMod(Sound *s) { s->mod = NULL; s->mod_paused = 0; }
void Sound_pauseMod(Sound *s) { if (s->mod) s->mod_paused = 1; }
void Sound_resumeMod(Sound *s) { s->mod_paused = 0; }

void Sound_SetVolumeSFX(Sound *s, unsigned v) { s->volume_sfx = v; }
unsigned Sound_GetVolumeSFX(Sound *s) { return s->volume_sfx; }
void Sound_SetVolumeMod(Sound *s, unsigned v) { s->volume_mod = v; }
unsigned Sound_GetVolumeMod(Sound *s) { return s->volume_mod; }

void *Module_Create(void *hinst) { (void)hinst; return calloc(1, sizeof(Module)); }
unsigned Module_Destroy(void *p) { free(p); return 1; }
void Module_SetVolume(Module *m, unsigned v) { m->volume = v; }
unsigned Module_GetVolume(Module *m) { return m->volume; }
void Module_SetLoop(Module *m, int l) { m->loop = l; }
int Module_GetLoop(Module *m) { return m->loop; }

/* A MOD file's format tag at offset 1080 names its channel count. */
int Module_LoadFile(Module *m, const char *name)
{
    unsigned char tag[4];
    unsigned channels = 0;
    FILE *f = fopen(name, "rb");
    if (!f) return 0;
    if (fseek(f, 1080, SEEK_SET) == 0 && fread(tag, 1, 4, f) == 4) {
        if (!memcmp(tag, "M.K.", 4) || !memcmp(tag, "M!K!", 4) || !memcmp(tag, "FLT4", 4))
            channels = 4;
        else if (!memcmp(tag, "FLT8", 4))
            channels = 8;
        else if (tag[0] >= '1' && tag[0] <= '9' && !memcmp(tag + 1, "CHN", 3))
            channels = tag[0] - '0';
        else if (tag[0] >= '0' && tag[0] <= '9' && tag[1] >= '0' && tag[1] <= '9' && !memcmp(tag + 2, "CH", 2))
            channels = (tag[0] - '0') * 10 + (tag[1] - '0');
    }
    fclose(f);
    if (!channels) return 0;
    m->channels = channels;
    m->loaded = 1;
    return 1;
}

void *SoundFX_Create(void *hinst) { (void)hinst; return calloc(1, sizeof(SoundFX)); }
unsigned SoundFX_Destroy(void *p) { free(p); return 1; }
void SoundFX_SetVolume(SoundFX *fx, unsigned v) { fx->volume = v; }
unsigned SoundFX_GetVolume(SoundFX *fx) { return fx->volume; }
void SoundFX_SetLoop(SoundFX *fx, int l) { fx->loop = l; }
int SoundFX_GetLoop(SoundFX *fx) { return fx->loop; }

static unsigned read_le32(const unsigned char *b) { return b[0] | b[1] << 8 | b[2] << 16 | (unsigned)b[3] << 24; }

/* A RIFF/WAVE file: its fmt chunk gives the byte rate, its data chunk the length. */
int SoundFX_LoadFile(SoundFX *fx, const char *name)
{
    unsigned char head[12], chunk[8], fmt[12];
    unsigned byte_rate = 0, size;
    long long data_size = -1;
    FILE *f = fopen(name, "rb");
    if (!f) return 0;
    if (fread(head, 1, 12, f) == 12 && !memcmp(head, "RIFF", 4) && !memcmp(head + 8, "WAVE", 4)) {
        while (fread(chunk, 1, 8, f) == 8) {
            size = read_le32(chunk + 4);
            if (!memcmp(chunk, "fmt ", 4) && size >= 12 && fread(fmt, 1, 12, f) == 12) {
                byte_rate = read_le32(fmt + 8);
                size -= 12;
            } else if (!memcmp(chunk, "data", 4)) {
                data_size = size;
                break;
            }
            if (fseek(f, size + (size & 1), SEEK_CUR) != 0) break;
        }
    }
    fclose(f);
    if (!byte_rate || data_size < 0) return 0;
    fx->length_ms = data_size * 1000 / byte_rate;
    fx->loaded = 1;
    return 1;
}
