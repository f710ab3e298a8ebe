/* Stand-in for winmm.dll: the MCI command strings the program sends (mciSendStringA and its
   helpers) and the wave-out volume. The sound device and the MCI drivers are a device and a
   renderer and are not rebuilt: each open device keeps the facts of its file, read through
   Debian's libmediainfo (length, channels, bits per sample, frame size and rate; a sequencer's
   MIDI file's length from Debian's libsmf, as libmediainfo gives none), a clock that
   play, pause and seek move, its volumes and whether its video is on; nothing is heard or
   shown. The cdaudio device plays the disc of kernel32's stand-in CD drive (cdtoc.h): its
   tracks and their starts, TMSF seeks and millisecond positions counted from the start of the
   disc. Mono hands the strings over as UTF-8. Replies are written to the caller's buffer; a
   failed command leaves it empty and returns an MCI error code, whose text mciGetErrorStringA
   gives. */
#include <math.h>
#include <stdint.h>
#include <string.h>
#include <strings.h>
#include <time.h>
#include <unistd.h>
#include "../kernel32/cdtoc.h"

/* libmediainfo's C API (MediaInfoDLL.h), its UTF-8 functions. */
void *MediaInfoA_New(void);
size_t MediaInfoA_Open(void *handle, const char *file);
const char *MediaInfoA_Get(void *handle, int stream, size_t number, const char *parameter, int info, int search);
void MediaInfoA_Delete(void *handle);
enum { STREAM_GENERAL, STREAM_VIDEO, STREAM_AUDIO };
#define INFO_TEXT 1

/* libsmf's API (smf.h, which needs glib's headers), the calls for a standard MIDI file's length. */
typedef struct smf_struct smf_t;
smf_t *smf_load(const char *file);
double smf_get_length_seconds(const smf_t *smf);
void smf_delete(smf_t *smf);

enum {
    ERR_INVALID_DEVICE_ID = 257, ERR_UNRECOGNIZED_KEYWORD = 259, ERR_UNRECOGNIZED_COMMAND = 261,
    ERR_INVALID_DEVICE_NAME = 263, ERR_BAD_INTEGER = 270, ERR_MISSING_PARAMETER = 273,
    ERR_UNSUPPORTED_FUNCTION = 274, ERR_FILE_NOT_FOUND = 275, ERR_DEVICE_NOT_READY = 276,
    ERR_OUTOFRANGE = 282, ERR_DUPLICATE_ALIAS = 289, ERR_INVALID_FILE = 296
};

static const struct { int code; const char *text; } error_texts[] = {
    {ERR_INVALID_DEVICE_ID, "The device ID is not valid."},
    {ERR_UNRECOGNIZED_KEYWORD, "The command holds a keyword the device does not know."},
    {ERR_UNRECOGNIZED_COMMAND, "The command is not known."},
    {ERR_INVALID_DEVICE_NAME, "The device is not open or not known."},
    {ERR_BAD_INTEGER, "A number in the command is not valid."},
    {ERR_MISSING_PARAMETER, "The command lacks a parameter."},
    {ERR_UNSUPPORTED_FUNCTION, "The device does not support this command."},
    {ERR_FILE_NOT_FOUND, "The file cannot be found."},
    {ERR_DEVICE_NOT_READY, "The device is not ready."},
    {ERR_OUTOFRANGE, "A value is out of range for this command."},
    {ERR_DUPLICATE_ALIAS, "The alias is already in use."},
    {ERR_INVALID_FILE, "The file cannot be played on this device."},
};

enum format { FORMAT_MS, FORMAT_FRAMES, FORMAT_MSF, FORMAT_TMSF };
enum mode { MODE_STOPPED, MODE_PLAYING, MODE_PAUSED };

struct device {
    int id;                               /* 0: free */
    char alias[256], type[32];
    int is_cd;
    long toc[CD_MAX_ENTRIES];             /* cdaudio: track starts, then the lead-out, in frames */
    int toc_count;
    double length;                        /* ms; from the start for files, the disc's end for CDs */
    int channels, bits, width, height;    /* 0 when the file has none */
    double fps;
    enum format format;
    enum mode mode;
    double from, to;                      /* ms: where the clock started, where play stops */
    struct timespec started;
    int volume, left_volume, right_volume, left_on, right_on, video_on;
};

#define MAX_DEVICES 64
static struct device devices[MAX_DEVICES];
static int last_id;
static uint32_t wave_volume = 0xFFFFFFFF;

static struct device *find(const char *alias)
{
    for (int i = 0; i < MAX_DEVICES; i++)
        if (devices[i].id && strcasecmp(devices[i].alias, alias) == 0)
            return &devices[i];
    return NULL;
}

static double now_ms(void)
{
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return t.tv_sec * 1000.0 + t.tv_nsec / 1e6;
}

static double frames_ms(long frames)
{
    return frames * 1000.0 / CD_FRAMES_PER_SECOND;
}

static double start_ms(struct device *d)
{
    return d->is_cd ? frames_ms(d->toc[0]) : 0;
}

/* The position, stopping the device once it has played to its end point. */
static double position(struct device *d)
{
    if (d->mode != MODE_PLAYING)
        return d->from;
    double at = d->from + (now_ms() - d->started.tv_sec * 1000.0 - d->started.tv_nsec / 1e6);
    if (at < d->to)
        return at;
    d->mode = MODE_STOPPED;
    d->from = d->to;
    return d->to;
}

static void move_to(struct device *d, double at, enum mode mode)
{
    d->from = at;
    d->mode = mode;
    clock_gettime(CLOCK_MONOTONIC, &d->started);
}

/* A time in the device's format, in ms; -1 when it cannot be read. */
static double parse_time(struct device *d, const char *text)
{
    double parts[4] = {0, 0, 0, 0};
    int count = 0;
    char *end;
    for (const char *p = text; count < 4; p = end + 1) {
        parts[count++] = strtod(p, &end);
        if (end == p || (*end && *end != ':'))
            return -1;
        if (!*end)
            break;
    }
    switch (d->format) {
    case FORMAT_FRAMES:
        return count == 1 && d->fps > 0 ? parts[0] * 1000 / d->fps : -1;
    case FORMAT_MSF:
        return parts[0] * 60000 + parts[1] * 1000 + frames_ms((long)parts[2]);
    case FORMAT_TMSF: {
        int track = (int)parts[0];
        if (track < 1 || track >= d->toc_count)
            return -1;
        return frames_ms(d->toc[track - 1]) + parts[1] * 60000 + parts[2] * 1000 + frames_ms((long)parts[3]);
    }
    default:
        return count == 1 ? parts[0] : -1;
    }
}

static void format_time(struct device *d, double ms, char *out, size_t size)
{
    long frames = lround(ms * CD_FRAMES_PER_SECOND / 1000);
    switch (d->format) {
    case FORMAT_FRAMES:
        snprintf(out, size, "%ld", lround(ms * d->fps / 1000));
        break;
    case FORMAT_MSF:
        snprintf(out, size, "%02ld:%02ld:%02ld", frames / 4500, frames / 75 % 60, frames % 75);
        break;
    case FORMAT_TMSF: {
        int track = 1;
        while (track < d->toc_count - 1 && d->toc[track] <= frames)
            track++;
        frames -= d->toc[track - 1];
        snprintf(out, size, "%02d:%02ld:%02ld:%02ld", track, frames / 4500, frames / 75 % 60, frames % 75);
        break;
    }
    default:
        snprintf(out, size, "%ld", lround(ms));
    }
}

/* Splits a command into words; a word in double quotes may hold blanks. */
static int split(char *text, char **words, int max)
{
    int count = 0;
    while (count < max) {
        while (*text == ' ' || *text == '\t')
            text++;
        if (!*text)
            break;
        if (*text == '"') {
            words[count++] = ++text;
            while (*text && *text != '"')
                text++;
        } else {
            words[count++] = text;
            while (*text && *text != ' ' && *text != '\t')
                text++;
        }
        if (*text)
            *text++ = 0;
    }
    return count;
}

static int is(const char *word, const char *keyword)
{
    return word && strcasecmp(word, keyword) == 0;
}

static int is_integer(const char *word)
{
    char *end;
    strtol(word, &end, 10);
    return end != word && !*end;
}

static int open_device(char **w, int n)
{
    const char *element = w[1], *type = NULL, *alias = w[1];
    for (int i = 2; i < n; i++) {
        if (is(w[i], "type") && i + 1 < n)
            type = w[++i];
        else if (is(w[i], "alias") && i + 1 < n)
            alias = w[++i];
        else if ((is(w[i], "parent") || is(w[i], "style")) && i + 1 < n)
            i++;
        else if (!is(w[i], "wait") && !is(w[i], "shareable"))
            return ERR_UNRECOGNIZED_KEYWORD;
    }
    static const char *types[] = {"waveaudio", "mpegvideo", "avivideo", "aviaudio", "sequencer", "cdaudio"};
    int known = 0;
    for (size_t i = 0; type && i < sizeof types / sizeof *types; i++)
        known |= is(type, types[i]);
    if (!known)
        return ERR_INVALID_DEVICE_NAME;
    if (find(alias))
        return ERR_DUPLICATE_ALIAS;
    struct device *d = NULL;
    for (int i = 0; i < MAX_DEVICES && !d; i++)
        if (!devices[i].id)
            d = &devices[i];
    if (!d)
        return ERR_UNSUPPORTED_FUNCTION;
    memset(d, 0, sizeof *d);
    if (is(type, "cdaudio")) {
        d->is_cd = 1;
        d->toc_count = cd_read_toc((unsigned char)element[0], d->toc);
        if (d->toc_count < 0)
            return ERR_INVALID_DEVICE_NAME;
        d->length = d->toc_count >= 2 ? frames_ms(d->toc[d->toc_count - 1]) : 0;
    } else {
        char path[4096];
        snprintf(path, sizeof path, "%s", element);
        for (char *c = path; *c; c++)
            if (*c == '\\')
                *c = '/';
        if (access(path, R_OK) != 0)
            return ERR_FILE_NOT_FOUND;
        void *info = MediaInfoA_New();
        MediaInfoA_Open(info, path);
        d->length = atof(MediaInfoA_Get(info, STREAM_GENERAL, 0, "Duration", INFO_TEXT, 0));
        d->channels = atoi(MediaInfoA_Get(info, STREAM_AUDIO, 0, "Channel(s)", INFO_TEXT, 0));
        d->bits = atoi(MediaInfoA_Get(info, STREAM_AUDIO, 0, "BitDepth", INFO_TEXT, 0));
        d->width = atoi(MediaInfoA_Get(info, STREAM_VIDEO, 0, "Width", INFO_TEXT, 0));
        d->height = atoi(MediaInfoA_Get(info, STREAM_VIDEO, 0, "Height", INFO_TEXT, 0));
        d->fps = atof(MediaInfoA_Get(info, STREAM_VIDEO, 0, "FrameRate", INFO_TEXT, 0));
        MediaInfoA_Delete(info);
        if (is(type, "sequencer")) {
            smf_t *smf = smf_load(path);
            d->length = smf ? smf_get_length_seconds(smf) * 1000 : 0;
            if (smf)
                smf_delete(smf);
            if (d->length <= 0)
                return ERR_INVALID_FILE;
        } else if (d->length <= 0 || (!d->channels && !d->width) || (is(type, "waveaudio") && !d->channels))
            return ERR_INVALID_FILE;
    }
    snprintf(d->alias, sizeof d->alias, "%s", alias);
    snprintf(d->type, sizeof d->type, "%s", type);
    d->volume = d->left_volume = d->right_volume = 1000;
    d->left_on = d->right_on = d->video_on = 1;
    d->from = d->to = start_ms(d);
    d->id = ++last_id;
    return 0;
}

static int set(struct device *d, char **w, int n)
{
    if (n >= 5 && is(w[2], "time") && is(w[3], "format")) {
        if (is(w[4], "ms") || is(w[4], "milliseconds"))
            d->format = FORMAT_MS;
        else if (is(w[4], "frames") && d->fps > 0)
            d->format = FORMAT_FRAMES;
        else if (is(w[4], "msf") && d->is_cd)
            d->format = FORMAT_MSF;
        else if (is(w[4], "tmsf") && d->is_cd)
            d->format = FORMAT_TMSF;
        else
            return ERR_UNSUPPORTED_FUNCTION;
        return 0;
    }
    if (n >= 5 && is(w[2], "audio") && (is(w[4], "on") || is(w[4], "off"))) {
        int on = is(w[4], "on");
        if (is(w[3], "all") || is(w[3], "left"))
            d->left_on = on;
        if (is(w[3], "all") || is(w[3], "right"))
            d->right_on = on;
        return is(w[3], "all") || is(w[3], "left") || is(w[3], "right") ? 0 : ERR_UNRECOGNIZED_KEYWORD;
    }
    if (n >= 4 && is(w[2], "video")) {
        if (!d->width)
            return ERR_UNSUPPORTED_FUNCTION;
        d->video_on = is(w[3], "on");
        return 0;
    }
    return ERR_UNRECOGNIZED_KEYWORD;
}

static int setaudio(struct device *d, char **w, int n)
{
    int *target = &d->volume, at = 2;
    if (n > 2 && (is(w[2], "left") || is(w[2], "right"))) {
        target = is(w[2], "left") ? &d->left_volume : &d->right_volume;
        at = 3;
    }
    if (n != at + 3 || !is(w[at], "volume") || !is(w[at + 1], "to"))
        return ERR_UNRECOGNIZED_KEYWORD;
    if (!is_integer(w[at + 2]))
        return ERR_BAD_INTEGER;
    long value = strtol(w[at + 2], NULL, 10);
    if (value < 0 || value > 1000)
        return ERR_OUTOFRANGE;
    *target = (int)value;
    return 0;
}

static int status(struct device *d, char **w, int n, char *reply, size_t size)
{
    if (n > 3 && is(w[n - 1], "wait"))
        n--;
    const char *item = n > 2 ? w[2] : "";
    const char *second = n > 3 ? w[3] : "";
    double at = position(d);
    if (is(item, "length"))
        format_time(d, d->length - start_ms(d), reply, size);
    else if (is(item, "position"))
        format_time(d, at, reply, size);
    else if (is(item, "mode"))
        snprintf(reply, size, "%s", d->is_cd && d->toc_count < 2 ? "not ready" : (const char *[]){"stopped", "playing", "paused"}[d->mode]);
    else if (is(item, "ready"))
        snprintf(reply, size, "%s", d->is_cd && d->toc_count < 2 ? "false" : "true");
    else if (is(item, "channels") && d->channels)
        snprintf(reply, size, "%d", d->channels);
    else if (is(item, "bitspersample") && d->bits)
        snprintf(reply, size, "%d", d->bits);
    else if (is(item, "volume"))
        snprintf(reply, size, "%d", d->volume);
    else if ((is(item, "left") || is(item, "right")) && is(second, "volume"))
        snprintf(reply, size, "%d", is(item, "left") ? d->left_volume : d->right_volume);
    else if (is(item, "video") && d->width)
        snprintf(reply, size, "%s", d->video_on ? "on" : "off");
    else if (is(item, "audio"))
        snprintf(reply, size, "%s", d->left_on || d->right_on ? "on" : "off");
    else if (is(item, "speed"))
        snprintf(reply, size, "1000");
    else if (is(item, "nominal") && is(second, "frame") && n > 4 && is(w[4], "rate") && d->fps > 0)
        snprintf(reply, size, "%ld", lround(d->fps * 1000));
    else if (is(item, "time") && is(second, "format"))
        snprintf(reply, size, "%s", (const char *[]){"milliseconds", "frames", "msf", "tmsf"}[d->format]);
    else
        return ERR_UNSUPPORTED_FUNCTION;
    return 0;
}

static int play_or_seek(struct device *d, char **w, int n, int play)
{
    double from = position(d), to = d->length;
    if (d->is_cd && d->toc_count < 2)
        return ERR_DEVICE_NOT_READY;
    for (int i = 2; i < n; i++) {
        if (is(w[i], "wait"))
            continue;
        if (!play && is(w[i], "to") && i + 1 < n && (is(w[i + 1], "start") || is(w[i + 1], "end"))) {
            from = is(w[++i], "start") ? start_ms(d) : d->length;
            continue;
        }
        if (!(is(w[i], "from") && play) && !is(w[i], "to"))
            return ERR_UNRECOGNIZED_KEYWORD;
        if (i + 1 >= n)
            return ERR_MISSING_PARAMETER;
        double at = parse_time(d, w[i + 1]);
        if (at < 0)
            return ERR_BAD_INTEGER;
        if (at > d->length)
            return ERR_OUTOFRANGE;
        if (is(w[i], "from") || !play)
            from = at;
        else
            to = at;
        i++;
    }
    d->to = play ? to : d->length;
    move_to(d, from, play ? MODE_PLAYING : MODE_STOPPED);
    return 0;
}

static int command(char **w, int n, char *reply, size_t size)
{
    if (n == 0)
        return ERR_UNRECOGNIZED_COMMAND;
    if (n < 2)
        return ERR_MISSING_PARAMETER;
    if (is(w[0], "open"))
        return open_device(w, n);
    if (is(w[0], "close") && is(w[1], "all")) {
        memset(devices, 0, sizeof devices);
        return 0;
    }
    if (is(w[0], "set") && is(w[1], "all")) {
        for (int i = 0; i < MAX_DEVICES; i++)
            if (devices[i].id && devices[i].width)
                set(&devices[i], w, n);
        return 0;
    }
    struct device *d = find(w[1]);
    if (!d)
        return ERR_INVALID_DEVICE_NAME;
    if (is(w[0], "close")) {
        d->id = 0;
        return 0;
    }
    if (is(w[0], "set"))
        return set(d, w, n);
    if (is(w[0], "setaudio"))
        return setaudio(d, w, n);
    if (is(w[0], "status"))
        return status(d, w, n, reply, size);
    if (is(w[0], "info")) {
        if (n > 2 && is(w[2], "product"))
            snprintf(reply, size, "Stand-in %s device", d->type);
        else if (n > 2 && is(w[2], "version"))
            snprintf(reply, size, "1.0");
        else
            return ERR_UNSUPPORTED_FUNCTION;
        return 0;
    }
    if (is(w[0], "where")) {
        if (n < 3 || !is(w[2], "source") || !d->width)
            return ERR_UNSUPPORTED_FUNCTION;
        snprintf(reply, size, "0 0 %d %d", d->width, d->height);
        return 0;
    }
    if (is(w[0], "play") || is(w[0], "seek"))
        return play_or_seek(d, w, n, is(w[0], "play"));
    if (is(w[0], "pause") || is(w[0], "stop")) {
        move_to(d, position(d), is(w[0], "pause") ? MODE_PAUSED : MODE_STOPPED);
        return 0;
    }
    if (is(w[0], "resume")) {
        move_to(d, position(d), d->mode == MODE_PAUSED ? MODE_PLAYING : d->mode);
        return 0;
    }
    if (is(w[0], "window") || is(w[0], "put")) {
        static const char *states[] = {"hide", "show", "minimize", "maximize", "restore", "iconic", "normal", "no", "noactivate"};
        if (!d->width)
            return ERR_UNSUPPORTED_FUNCTION;
        if (is(w[0], "put")) {
            if (n < 8 || !is(w[2], "window") || !is(w[3], "at"))
                return ERR_MISSING_PARAMETER;
            for (int i = 4; i < 8; i++)
                if (!is_integer(w[i]))
                    return ERR_BAD_INTEGER;
            return 0;
        }
        if (n > 3 && is(w[2], "handle"))
            return is_integer(w[3]) ? 0 : ERR_BAD_INTEGER;
        for (size_t i = 0; n > 3 && is(w[2], "state") && i < sizeof states / sizeof *states; i++)
            if (is(w[3], states[i]))
                return 0;
        return ERR_UNRECOGNIZED_KEYWORD;
    }
    return ERR_UNRECOGNIZED_COMMAND;
}

int mciSendStringA(const char *text, char *reply, int reply_length, int callback)
{
    char copy[8192], answer[256] = "", *words[32];
    (void)callback;
    snprintf(copy, sizeof copy, "%s", text ? text : "");
    int error = command(words, split(copy, words, 32), answer, sizeof answer);
    if (reply && reply_length > 0)
        snprintf(reply, reply_length, "%s", error ? "" : answer);
    return error;
}

int mciGetErrorStringA(int error, char *text, int length)
{
    for (size_t i = 0; i < sizeof error_texts / sizeof *error_texts; i++)
        if (error_texts[i].code == error) {
            snprintf(text, length, "%s", error_texts[i].text);
            return 1;
        }
    if (length > 0)
        text[0] = 0;
    return 0;
}

long long mciGetDeviceIDA(const char *alias)
{
    struct device *d = find(alias);
    return d ? d->id : 0;
}

/* Only MCI_SET is known, for an open device. */
long long mciSendCommandA(long long id, long long message, long long flags, void *parameters)
{
    for (int i = 0; i < MAX_DEVICES; i++)
        if (id && devices[i].id == id)
            return message == 0x80D ? 0 : ERR_UNSUPPORTED_FUNCTION;
    return ERR_INVALID_DEVICE_ID;
}

/* One wave-out device; its volume is the left channel in the low word, the right in the high. */
int waveOutGetNumDevs(void)
{
    return 1;
}

int waveOutGetVolume(void *device, uint32_t *volume)
{
    if (!volume)
        return 11;
    *volume = wave_volume;
    return 0;
}

int waveOutSetVolume(void *device, uint32_t volume)
{
    wave_volume = volume;
    return 0;
}

int waveOutGetDevCaps(intptr_t device, void *caps, unsigned int size)
{
    struct __attribute__((packed)) {
        uint16_t manufacturer, product;
        uint32_t version;
        char name[32];
        uint32_t formats;
        uint16_t channels, reserved;
        uint32_t support;
    } answer = {0, 0, 0x100, "Stand-in wave out", 0xFFF, 2, 0, 0x4 | 0x8};
    if ((int)device != 0 && (int)device != -1)
        return 2;
    memcpy(caps, &answer, size < sizeof answer ? size : sizeof answer);
    return 0;
}
