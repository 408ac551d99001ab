/* Stand-in for Windows' WINMM.dll, built as libWINMM.so for Mono: mciSendStringA for the one
 * waveaudio device that Wav.vb drives (open new type waveaudio alias A; record, pause, resume,
 * stop, save A FILE or save A "FILE", close). The microphone is a device, so this is a plain
 * stand-in: it takes samples in the format a new waveaudio device starts with (PCM, 11025 Hz,
 * 8 bit, mono) for as long as it is recording, pauses left out, and save writes a WAV with that
 * many samples. They come from the WAV file named by WAVEIN_FILE (PCM data in that format, from
 * its start, silence after its end), else silence. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <time.h>

#define RATE 11025
#define MCIERR_UNRECOGNIZED_KEYWORD 259
#define MCIERR_UNRECOGNIZED_COMMAND 261
#define MCIERR_INVALID_DEVICE_NAME 263
#define MCIERR_DEVICE_OPEN 265
#define MCIERR_FILE_NOT_SAVED 286

static int opened, recording;
static double started, seconds;
static char alias[64];

static double now(void) {
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return t.tv_sec + t.tv_nsec / 1e9;
}

static void halt(void) {
    if (recording) seconds += now() - started;
    recording = 0;
}

/* The size of the data chunk of a WAV file, with the file positioned at its start; 0 if none. */
static uint32_t find_data(FILE *in) {
    uint32_t ck[2];
    if (fseek(in, 12, SEEK_SET) != 0) return 0;
    while (fread(ck, 4, 2, in) == 2) {
        if (!memcmp(ck, "data", 4)) return ck[1];
        if (fseek(in, ck[1] + (ck[1] & 1), SEEK_CUR) != 0) return 0;
    }
    return 0;
}

static int save(const char *name) {
    uint32_t n = (uint32_t)(seconds * RATE), avail = 0;
    const char *source = getenv("WAVEIN_FILE");
    FILE *in = source && *source ? fopen(source, "rb") : NULL, *out = fopen(name, "wb");
    if (in) avail = find_data(in);
    if (!out) { if (in) fclose(in); return MCIERR_FILE_NOT_SAVED; }
    uint32_t head[11] = { 0x46464952 /* RIFF */, 36 + n, 0x45564157 /* WAVE */, 0x20746d66 /* fmt */, 16,
                          1 | (1 << 16), RATE, RATE, 1 | (8 << 16), 0x61746164 /* data */, n };
    fwrite(head, 4, 11, out);
    for (uint32_t i = 0; i < n; i++) {
        int c = i < avail ? fgetc(in) : EOF;
        fputc(c == EOF ? 0x80 : c, out);
    }
    if (n & 1) fputc(0, out);
    if (in) fclose(in);
    return fclose(out) == 0 ? 0 : MCIERR_FILE_NOT_SAVED;
}

int32_t mciSendStringA(const char *cmd, void *ret, int32_t retlen, int32_t hwnd) {
    char verb[16], name[64], type[32], as[64];
    int rest = 0;
    if (!cmd || sscanf(cmd, "%15s %63s%n", verb, name, &rest) < 2) return MCIERR_UNRECOGNIZED_COMMAND;
    if (!strcasecmp(verb, "open")) {
        if (strcasecmp(name, "new") || sscanf(cmd + rest, " type %31s alias %63s", type, as) != 2 ||
            strcasecmp(type, "waveaudio"))
            return MCIERR_INVALID_DEVICE_NAME;
        if (opened) return MCIERR_DEVICE_OPEN;
        strcpy(alias, as);
        opened = 1;
        recording = 0;
        seconds = 0;
        return 0;
    }
    if (!opened || strcasecmp(name, alias)) return MCIERR_INVALID_DEVICE_NAME;
    if (!strcasecmp(verb, "record") || !strcasecmp(verb, "resume")) {
        if (!recording) started = now();
        recording = 1;
    } else if (!strcasecmp(verb, "pause") || !strcasecmp(verb, "stop")) {
        halt();
    } else if (!strcasecmp(verb, "save")) {
        /* The file name is one word, or a quoted string that may hold spaces. */
        char file[1024];
        int end = 0;
        halt();
        if (sscanf(cmd + rest, " \"%1023[^\"]\"%n", file, &end) < 1 && sscanf(cmd + rest, " %1023s%n", file, &end) < 1)
            return MCIERR_FILE_NOT_SAVED;
        while (cmd[rest + end] == ' ') end++;
        return cmd[rest + end] ? MCIERR_UNRECOGNIZED_KEYWORD : save(file);
    } else if (!strcasecmp(verb, "close")) {
        halt();
        opened = 0;
    } else {
        return MCIERR_UNRECOGNIZED_COMMAND;
    }
    return 0;
}
