/* Stand-in for winmm.dll's mciSendStringA (Windows' MCI device), built with gcc into libwinmm.so,
   which Mono loads for the class's Declare. There is no sound: it opens WAV files only, keeps the
   open song's state and runs its position on a clock. Written in C because Mono can only call a
   native library for a Declare. */
#include <stdio.h>
#include <string.h>
#include <time.h>

enum { ERR_COMMAND = 261, ERR_DEVICE = 263, ERR_RANGE = 265, ERR_FILE = 275, ERR_ALIAS = 289 };

static char alias[64], mode[16]; /* alias is empty while nothing is open */
static long length, speed, volume;
static double position, since; /* position in ms as of the clock's reading 'since' */
static int muted;

static double clock_ms(void) {
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return t.tv_sec * 1e3 + t.tv_nsec / 1e6;
}

/* Moves a playing song's position on by the time since the last reading, at its speed. */
static void run_clock(void) {
    double now = clock_ms();
    if (strcmp(mode, "playing") == 0) {
        position += (now - since) * speed / 1000;
        if (position >= length) {
            position = length;
            strcpy(mode, "stopped");
        }
    }
    since = now;
}

/* Length in ms of a RIFF WAV file, or -1 when it can't be read as one. */
static long wav_length(const char *path) {
    unsigned char head[12], chunk[8], fmt[12];
    long byte_rate = 0, size;
    FILE *f = fopen(path, "rb");
    if (!f) return -1;
    if (fread(head, 1, 12, f) != 12 || memcmp(head, "RIFF", 4) || memcmp(head + 8, "WAVE", 4)) {
        fclose(f);
        return -1;
    }
    while (fread(chunk, 1, 8, f) == 8) {
        size = chunk[4] | chunk[5] << 8 | chunk[6] << 16 | (long)chunk[7] << 24;
        if (!memcmp(chunk, "data", 4)) {
            fclose(f);
            return byte_rate > 0 ? (long)(size * 1000.0 / byte_rate) : -1;
        }
        if (!memcmp(chunk, "fmt ", 4) && size >= 12 && fread(fmt, 1, 12, f) == 12) {
            byte_rate = fmt[8] | fmt[9] << 8 | fmt[10] << 16 | (long)fmt[11] << 24;
            size -= 12;
        }
        fseek(f, size + (size & 1), SEEK_CUR);
    }
    fclose(f);
    return -1;
}

static int reply(char *returnString, unsigned returnLength, const char *text) {
    if (returnLength > 0) {
        size_t n = strlen(text) < returnLength ? strlen(text) : returnLength - 1;
        memcpy(returnString, text, n);
        returnString[n] = 0;
    }
    return 0;
}

int mciSendStringA(const char *command, char *returnString, unsigned returnLength, int hwndCallback) {
    char verb[16], name[64], path[4096], number[32];
    const char *rest;
    long value;
    int skip = 0;
    (void)hwndCallback;
    if (sscanf(command, "open \"%4095[^\"]\" alias %63s", path, name) == 2) {
        if (alias[0] && strcmp(alias, name) == 0) return ERR_ALIAS;
        if ((value = wav_length(path)) < 0) return ERR_FILE;
        strcpy(alias, name);
        strcpy(mode, "stopped");
        length = value;
        position = 0;
        speed = volume = 1000;
        muted = 0;
        return 0;
    }
    if (sscanf(command, "%15s %63s %n", verb, name, &skip) < 2) return ERR_COMMAND;
    rest = command + skip;
    if (strcmp(verb, "close") == 0 && strcmp(name, "all") == 0) {
        alias[0] = 0;
        return 0;
    }
    if (!alias[0] || strcmp(name, alias) != 0) return ERR_DEVICE;
    run_clock();
    if (strcmp(verb, "close") == 0 && !*rest) {
        alias[0] = 0;
    } else if (strcmp(verb, "play") == 0 && !*rest) {
        strcpy(mode, "playing");
    } else if (strcmp(verb, "pause") == 0 && !*rest) {
        strcpy(mode, "paused");
    } else if (strcmp(verb, "resume") == 0 && !*rest) {
        if (strcmp(mode, "paused") == 0) strcpy(mode, "playing");
    } else if (strcmp(verb, "stop") == 0 && !*rest) {
        strcpy(mode, "stopped");
    } else if ((strcmp(verb, "play") == 0 && sscanf(rest, "from %ld", &value) == 1) ||
               (strcmp(verb, "seek") == 0 && sscanf(rest, "to %ld", &value) == 1)) {
        if (value < 0 || value > length) return ERR_RANGE;
        position = value;
        strcpy(mode, strcmp(verb, "play") == 0 ? "playing" : "stopped");
    } else if (strcmp(verb, "status") == 0) {
        if (strcmp(rest, "mode") == 0) return reply(returnString, returnLength, mode);
        if (strcmp(rest, "position") == 0) value = (long)position;
        else if (strcmp(rest, "length") == 0) value = length;
        else if (strcmp(rest, "speed") == 0) value = speed;
        else if (strcmp(rest, "volume") == 0) value = volume;
        else return ERR_COMMAND;
        sprintf(number, "%ld", value);
        return reply(returnString, returnLength, number);
    } else if (strcmp(verb, "set") == 0 && strcmp(rest, "time format milliseconds") == 0) {
    } else if (strcmp(verb, "set") == 0 && sscanf(rest, "speed %ld", &value) == 1) {
        speed = value;
    } else if (strcmp(verb, "setaudio") == 0 && sscanf(rest, "volume to %ld", &value) == 1) {
        if (value < 0 || value > 1000) return ERR_RANGE;
        volume = value;
    } else if (strcmp(verb, "set") == 0 && strcmp(rest, "audio all off") == 0) {
        muted = 1;
    } else if (strcmp(verb, "set") == 0 && strcmp(rest, "audio all on") == 0) {
        muted = 0;
    } else {
        return ERR_COMMAND;
    }
    return 0;
}
