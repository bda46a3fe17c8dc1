/*
 * winmm.c - stand-in for winmm.dll's mciSendString, for running the game under Mono.
 *
 * src/AudioPlayer.vb sends MCI command strings to winmm.dll, which does not exist outside
 * Windows. Battle.exe.config (src/App.config) maps winmm.dll to this library, libwinmm.so,
 * which src/Battle.vbproj compiles with gcc next to Battle.exe on every build. It plays no
 * sound: it keeps the state each alias would have in MCI and appends every command, with its
 * result, to the file named by the environment variable WINMM_LOG (no log when it is unset),
 * so a run shows what the game played.
 *
 * Commands understood, exactly the ones AudioPlayer sends:
 *   open "<path>" type MPEGVideo alias <a>   missing file: 275, not a WAV file: 296,
 *                                            alias already open: 289
 *   setaudio <a> volume to <n>               n is 0 to 1000 (else 282; not a number: 270)
 *   status <a> mode                          "playing" or "stopped", written into the return buffer
 *   play <a> from 0                          "playing" for the file's length, read from its WAV
 *                                            header, then "stopped"
 *   stop <a>                                 "stopped"
 *   close <a>                                forgets the alias
 * Any other verb gives 261 and any other keyword 259. An alias that is not open gives 263, as
 * winmm does. Backslashes in paths are read as '/'.
 * Mono passes the strings as UTF-8 (CharSet Auto/Ansi), so they are plain char strings here.
 */
#include <ctype.h>
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <time.h>

#define MCIERR_UNRECOGNIZED_KEYWORD 259
#define MCIERR_UNRECOGNIZED_COMMAND 261
#define MCIERR_INVALID_DEVICE_NAME 263
#define MCIERR_OUT_OF_MEMORY 264
#define MCIERR_PARAM_OVERFLOW 268
#define MCIERR_BAD_INTEGER 270
#define MCIERR_MISSING_PARAMETER 273
#define MCIERR_FILE_NOT_FOUND 275
#define MCIERR_OUTOFRANGE 282
#define MCIERR_DUPLICATE_ALIAS 289
#define MCIERR_NO_CLOSING_QUOTE 294
#define MCIERR_INVALID_FILE 296

typedef struct {
    char alias[128];
    long length_ms;  /* from the WAV header */
    long volume;     /* 0..1000, MCI's scale */
    int playing;     /* play was sent, no stop since and the file has not run out */
    long started;    /* clock at play */
} Device;

static Device *devices;
static int device_count;
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;

static long now_ms(void)
{
    struct timespec ts;
    clock_gettime(CLOCK_MONOTONIC, &ts);
    return (long)ts.tv_sec * 1000 + ts.tv_nsec / 1000000;
}

static Device *find(const char *alias)
{
    for (int i = 0; i < device_count; i++)
        if (strcasecmp(devices[i].alias, alias) == 0)
            return &devices[i];
    return NULL;
}

/* Next word of the command; a quoted word loses its quotes. NULL at the end. */
static char *next_word(char **p, int *unclosed)
{
    char *s = *p;
    while (*s && isspace((unsigned char)*s))
        s++;
    if (!*s)
        return NULL;
    char *word = s;
    if (*s == '"') {
        word = ++s;
        while (*s && *s != '"')
            s++;
        if (!*s)
            *unclosed = 1;
    } else {
        while (*s && !isspace((unsigned char)*s))
            s++;
    }
    if (*s)
        *s++ = '\0';
    *p = s;
    return word;
}

static int parse_long(const char *s, long *out)
{
    char *end;
    if (!s || !*s)
        return 0;
    *out = strtol(s, &end, 10);
    return *end == '\0';
}

static uint32_t le32(const unsigned char *b)
{
    return b[0] | b[1] << 8 | b[2] << 16 | (uint32_t)b[3] << 24;
}

/* Length in ms from a RIFF/WAVE header, -1 when the file is not one. */
static long wav_length(FILE *f)
{
    unsigned char head[12], chunk[8], fmt[16];
    uint32_t byte_rate = 0;
    if (fread(head, 1, 12, f) != 12 || memcmp(head, "RIFF", 4) || memcmp(head + 8, "WAVE", 4))
        return -1;
    while (fread(chunk, 1, 8, f) == 8) {
        uint32_t size = le32(chunk + 4);
        if (memcmp(chunk, "fmt ", 4) == 0) {
            if (size < 16 || fread(fmt, 1, 16, f) != 16)
                return -1;
            byte_rate = le32(fmt + 8);
            size -= 16;
        } else if (memcmp(chunk, "data", 4) == 0) {
            return byte_rate ? (long)((uint64_t)size * 1000 / byte_rate) : -1;
        }
        if (fseek(f, size + (size & 1), SEEK_CUR) != 0)
            return -1;
    }
    return -1;
}

/* open "<path>" type <type> alias <a> */
static int do_open(char *rest)
{
    int unclosed = 0;
    char *path = next_word(&rest, &unclosed);
    if (unclosed)
        return MCIERR_NO_CLOSING_QUOTE;
    if (!path)
        return MCIERR_MISSING_PARAMETER;
    char *word = next_word(&rest, &unclosed);
    if (!word || strcasecmp(word, "type"))
        return MCIERR_UNRECOGNIZED_KEYWORD;
    if (!next_word(&rest, &unclosed))
        return MCIERR_MISSING_PARAMETER;
    word = next_word(&rest, &unclosed);
    if (!word || strcasecmp(word, "alias"))
        return MCIERR_UNRECOGNIZED_KEYWORD;
    char *alias = next_word(&rest, &unclosed);
    if (!alias)
        return MCIERR_MISSING_PARAMETER;
    if (next_word(&rest, &unclosed))
        return MCIERR_UNRECOGNIZED_KEYWORD;
    if (strlen(alias) >= sizeof devices[0].alias)
        return MCIERR_PARAM_OVERFLOW;
    if (find(alias))
        return MCIERR_DUPLICATE_ALIAS;
    for (char *c = path; *c; c++)
        if (*c == '\\')
            *c = '/';
    FILE *f = fopen(path, "rb");
    if (!f)
        return MCIERR_FILE_NOT_FOUND;
    long length = wav_length(f);
    fclose(f);
    if (length < 0)
        return MCIERR_INVALID_FILE;
    Device *grown = realloc(devices, (device_count + 1) * sizeof *devices);
    if (!grown)
        return MCIERR_OUT_OF_MEMORY;
    devices = grown;
    Device *d = &devices[device_count++];
    memset(d, 0, sizeof *d);
    strcpy(d->alias, alias);
    d->length_ms = length;
    d->volume = 1000;
    return 0;
}

static int answer(char *ret, int ret_len, const char *text)
{
    if (!ret || ret_len <= 0)
        return 0;
    if ((int)strlen(text) >= ret_len)
        return MCIERR_PARAM_OVERFLOW;
    strcpy(ret, text);
    return 0;
}

static int run(char *cmd, char *ret, int ret_len)
{
    int unclosed = 0;
    char *rest = cmd;
    char *verb = next_word(&rest, &unclosed);
    if (!verb)
        return MCIERR_UNRECOGNIZED_COMMAND;
    if (strcasecmp(verb, "open") == 0)
        return do_open(rest);
    if (strcasecmp(verb, "setaudio") && strcasecmp(verb, "status") && strcasecmp(verb, "play") &&
        strcasecmp(verb, "stop") && strcasecmp(verb, "close"))
        return MCIERR_UNRECOGNIZED_COMMAND;

    char *alias = next_word(&rest, &unclosed);
    if (!alias)
        return MCIERR_MISSING_PARAMETER;
    Device *d = find(alias);
    if (!d)
        return MCIERR_INVALID_DEVICE_NAME;
    char *word = next_word(&rest, &unclosed);

    if (strcasecmp(verb, "setaudio") == 0) {
        char *to = next_word(&rest, &unclosed), *value = next_word(&rest, &unclosed);
        long n;
        if (!word || strcasecmp(word, "volume") || !to || strcasecmp(to, "to"))
            return MCIERR_UNRECOGNIZED_KEYWORD;
        if (!parse_long(value, &n))
            return MCIERR_BAD_INTEGER;
        if (n < 0 || n > 1000)
            return MCIERR_OUTOFRANGE;
        d->volume = n;
        return 0;
    }
    if (strcasecmp(verb, "status") == 0) {
        if (!word)
            return MCIERR_MISSING_PARAMETER;
        if (strcasecmp(word, "mode"))
            return MCIERR_UNRECOGNIZED_KEYWORD;
        if (d->playing && now_ms() - d->started >= d->length_ms)
            d->playing = 0;
        return answer(ret, ret_len, d->playing ? "playing" : "stopped");
    }
    if (strcasecmp(verb, "play") == 0) {
        char *from = next_word(&rest, &unclosed);
        if (!word || strcasecmp(word, "from") || !from || strcmp(from, "0"))
            return MCIERR_UNRECOGNIZED_KEYWORD;
        d->started = now_ms();
        d->playing = d->length_ms > 0;
        return 0;
    }
    if (word)
        return MCIERR_UNRECOGNIZED_KEYWORD;
    if (strcasecmp(verb, "stop") == 0) {
        d->playing = 0;
        return 0;
    }
    /* close */
    *d = devices[--device_count];
    return 0;
}

static void log_command(const char *command, int result, const char *ret)
{
    static long first;
    const char *path = getenv("WINMM_LOG");
    if (!path || !*path)
        return;
    FILE *f = fopen(path, "a");
    if (!f)
        return;
    long t = now_ms();
    if (!first)
        first = t;
    fprintf(f, "%7ld %s => %d", t - first, command, result);
    if (result == 0 && ret && *ret)
        fprintf(f, " \"%s\"", ret);
    fputc('\n', f);
    fclose(f);
}

int mciSendString(const char *command, char *ret, int ret_len, void *callback)
{
    (void)callback;
    if (ret && ret_len > 0)
        ret[0] = '\0';
    if (!command)
        return MCIERR_UNRECOGNIZED_COMMAND;
    char *copy = strdup(command);
    if (!copy)
        return MCIERR_OUT_OF_MEMORY;
    pthread_mutex_lock(&lock);
    int result = run(copy, ret, ret_len);
    log_command(command, result, ret);
    pthread_mutex_unlock(&lock);
    free(copy);
    return result;
}
