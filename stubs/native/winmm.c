/* Stand-in for winmm.dll, the Windows sound host (Mono loads it as libwinmm.so). Nothing is heard:
 * PlaySound answers 1 for a readable RIFF/WAVE file, or a WAV image in memory with SND_MEMORY. */
#include <stdio.h>
#include <string.h>

#define SND_MEMORY 0x4

static int is_wave(const unsigned char *head)
{
    return !memcmp(head, "RIFF", 4) && !memcmp(head + 8, "WAVE", 4);
}

int PlaySound(const void *sound, void *module, int flags)
{
    unsigned char head[12];
    FILE *f;
    int ok;
    (void)module;
    if (!sound) return 0;
    if (flags & SND_MEMORY) return is_wave(sound);
    f = fopen(sound, "rb");
    if (!f) return 0;
    ok = fread(head, 1, 12, f) == 12 && is_wave(head);
    fclose(f);
    return ok;
}

int PlaySoundA(const char *name, void *module, int flags)
{
    return PlaySound(name, module, flags);
}
