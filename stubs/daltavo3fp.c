/*
 * Stand-in for the DALTAVO3FP native playback engine, a decoder and renderer that can't be had
 * here and is not rebuilt. It lets the player's managed code run: it understands 16-bit PCM WAV
 * files (one audio stream), binary PPM files (P6, maxval 255; several images one after another
 * are the frames of a 25 fps video) and folders (a disc whose titles are the supported files in
 * it, in name order). Every answer is computed from the calls and the files; nothing is shown on
 * screen or played out loud. One mutex and one engine thread per player; the engine thread runs
 * the clock, takes submitted text layers and sends the events through the callback.
 */
#define _GNU_SOURCE
#include <dirent.h>
#include <errno.h>
#include <math.h>
#include <pthread.h>
#include <stdarg.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <time.h>

enum { R_SUCCESS, R_FAILED, R_INVALID_ARGUMENT, R_INVALID_STATE, R_BUFFER_TOO_SMALL, R_UNSUPPORTED };
enum { EV_STATE, EV_OPENED, EV_OPERATION, EV_ENDED, EV_ERROR, EV_COLOR_MODE, EV_DEVICE };
enum { ST_NO_MEDIA, ST_STOPPED, ST_PLAYING, ST_PAUSED };
enum { MEDIA_AUDIO = 1, MEDIA_VIDEO = 2 };
enum { NAV_MENU, NAV_UP, NAV_DOWN, NAV_ACTIVATE, NAV_TITLE, NAV_POINT };

#define TICKS_PER_SECOND 10000000LL
#define FRAME_TICKS 400000LL   /* 25 fps */
#define PEAK_BLOCK_TICKS 200000LL /* 20 ms */
#define KEYFRAME_INTERVAL 10
#define SLOT_COUNT 4
#define MENU_WIDTH 640
#define MENU_HEIGHT 360

typedef void (*callback_t)(void *context, uint32_t type, const char *details);

typedef struct { uint32_t size, version; callback_t callback; void *context; } config_t;
typedef struct { uint32_t size, version, state; int32_t video_stream; int64_t position; } snapshot_t;
typedef struct { uint32_t size, version, x, y; float alpha, red, green, blue; } pixel_probe_t;
typedef struct {
    uint32_t size, version, channels;
    float peak[8];
    uint32_t input_channels;
    float input_peak[8];
} peaks_t;
typedef struct {
    uint32_t size, version;
    const char *text, *font;
    float font_size;
    uint32_t style, fore, stroke;
    float stroke_width;
    uint32_t shadow;
    float shadow_x, shadow_y, x, y, width, height;
    int32_t h_align, v_align;
    uint32_t is_bitmap;
    int32_t bitmap_width, bitmap_height, bitmap_stride;
    uint64_t content_id;
    const uint8_t *pixels;
} text_command_t;
typedef struct {
    uint32_t size, version, slot, command_size;
    uint64_t sequence;
    float target_fps;
    int32_t canvas_width, canvas_height;
    uint32_t command_count;
    const uint8_t *commands;
    float blur_radius;
    int32_t blur_passes, downsample;
    uint32_t mask_argb;
    float cover_width, lyrics_width, cover_left, cover_right, cover_vertical;
} text_layer_t;
typedef struct {
    uint32_t size, version;
    uint64_t submitted, drawn;
    uint32_t command_count, canvas_width, canvas_height, frames;
    uint64_t visible_pixels, cache_hits, cache_misses, back_buffers, shader_calls;
} text_status_t;

typedef struct {
    int kind;
    int64_t file_size, duration;
    int channels, sample_rate;
    int64_t sample_frames;
    int16_t *samples;
    int width, height;
    int64_t frames;
    uint8_t *rgb;
} media_t;

typedef struct { uint32_t type; char *details; } event_t;
typedef struct { text_status_t status; uint64_t *seen; size_t seen_count, seen_capacity; } slot_t;
typedef struct { char *data; size_t length, capacity; } text_t;

typedef struct player {
    pthread_mutex_t lock;
    pthread_cond_t wake;
    pthread_t thread;
    int quit;
    callback_t callback;
    void *context;
    char *last_error;
    event_t *events;
    size_t event_count, event_capacity;

    int has_media, state, video_stream, audio_stream;
    media_t media;
    int64_t base_position, base_clock;

    int has_external;
    media_t external;
    int64_t external_offset;
    float volume;
    int muted;
    int64_t discarded_block;

    uint32_t color_mode, force_hdr, interactive_move, view_360, exclusive;
    float sdr_peak_nits, hdr_peak_nits, paper_white_nits, yaw, pitch, field_of_view;
    void *output_window;

    int disc, title_count, title, menu, button;
    char **titles;

    slot_t slots[SLOT_COUNT];
} player_t;

/* ---- small helpers ---- */

static int64_t clock_ticks(void) {
    struct timespec now;
    clock_gettime(CLOCK_MONOTONIC, &now);
    return (int64_t)now.tv_sec * TICKS_PER_SECOND + now.tv_nsec / 100;
}

static void appendf(text_t *t, const char *format, ...) {
    va_list args;
    va_start(args, format);
    int needed = vsnprintf(NULL, 0, format, args);
    va_end(args);
    if (t->length + needed + 1 > t->capacity) {
        t->capacity = (t->length + needed + 1) * 2;
        t->data = realloc(t->data, t->capacity);
    }
    va_start(args, format);
    vsnprintf(t->data + t->length, needed + 1, format, args);
    va_end(args);
    t->length += needed;
}

static void append_json_string(text_t *t, const char *s) {
    appendf(t, "\"");
    for (; *s; s++) {
        unsigned char c = (unsigned char)*s;
        if (c == '"' || c == '\\') appendf(t, "\\%c", c);
        else if (c < 0x20) appendf(t, "\\u%04x", c);
        else appendf(t, "%c", c);
    }
    appendf(t, "\"");
}

/* Posts an event for the engine thread to send; takes ownership of details. */
static void post_owned(player_t *p, uint32_t type, char *details) {
    if (p->event_count == p->event_capacity) {
        p->event_capacity = p->event_capacity ? p->event_capacity * 2 : 16;
        p->events = realloc(p->events, p->event_capacity * sizeof(event_t));
    }
    p->events[p->event_count++] = (event_t){ type, details };
    pthread_cond_signal(&p->wake);
}

static void post(player_t *p, uint32_t type, const char *format, ...) {
    text_t t = { 0 };
    va_list args;
    va_start(args, format);
    int needed = vsnprintf(NULL, 0, format, args);
    va_end(args);
    t.data = malloc(needed + 1);
    va_start(args, format);
    vsnprintf(t.data, needed + 1, format, args);
    va_end(args);
    post_owned(p, type, t.data);
}

static int fail(player_t *p, int code, const char *format, ...) {
    va_list args;
    free(p->last_error);
    va_start(args, format);
    if (vasprintf(&p->last_error, format, args) < 0) p->last_error = NULL;
    va_end(args);
    return code;
}

static void set_state(player_t *p, int state) {
    if (p->state == state) return;
    p->state = state;
    post(p, EV_STATE, "{\"state\":%d}", state);
}

static int64_t position(player_t *p) {
    if (p->state != ST_PLAYING) return p->base_position;
    int64_t at = p->base_position + clock_ticks() - p->base_clock;
    return at < p->media.duration ? at : p->media.duration;
}

static void move_to(player_t *p, int64_t at) {
    p->base_position = at;
    p->base_clock = clock_ticks();
    post(p, EV_OPERATION, "{\"position\":%lld}", (long long)at);
}

/* ---- media files ---- */

static void free_media(media_t *m) {
    free(m->samples);
    free(m->rgb);
    memset(m, 0, sizeof(*m));
}

static uint32_t read_u32(const uint8_t *b) { return b[0] | b[1] << 8 | b[2] << 16 | (uint32_t)b[3] << 24; }
static uint16_t read_u16(const uint8_t *b) { return (uint16_t)(b[0] | b[1] << 8); }

static int parse_wav(player_t *p, const uint8_t *b, size_t n, media_t *m) {
    int bits = 0, format = 0;
    for (size_t at = 12; at + 8 <= n;) {
        uint32_t size = read_u32(b + at + 4);
        const uint8_t *body = b + at + 8;
        size_t available = n - at - 8 < size ? n - at - 8 : size;
        if (!memcmp(b + at, "fmt ", 4) && available >= 16) {
            format = read_u16(body);
            m->channels = read_u16(body + 2);
            m->sample_rate = (int)read_u32(body + 4);
            bits = read_u16(body + 14);
        } else if (!memcmp(b + at, "data", 4)) {
            if (format != 1 || bits != 16 || m->channels <= 0 || m->sample_rate <= 0)
                return fail(p, R_UNSUPPORTED, "只支持 16 位 PCM 的 WAV 文件。");
            m->sample_frames = (int64_t)(available / (2u * m->channels));
            m->samples = malloc(m->sample_frames * m->channels * 2 + 2);
            memcpy(m->samples, body, m->sample_frames * m->channels * 2);
            m->kind = MEDIA_AUDIO;
            m->duration = m->sample_frames * TICKS_PER_SECOND / m->sample_rate;
            return R_SUCCESS;
        }
        at += 8 + (size_t)size + (size & 1);
    }
    return fail(p, R_UNSUPPORTED, "WAV 文件缺少 fmt 或 data 块。");
}

static int ppm_number(const uint8_t *b, size_t n, size_t *at, int *value) {
    for (;;) {
        while (*at < n && strchr(" \t\r\n", b[*at])) (*at)++;
        if (*at < n && b[*at] == '#') { while (*at < n && b[*at] != '\n') (*at)++; continue; }
        break;
    }
    if (*at >= n || b[*at] < '0' || b[*at] > '9') return 0;
    for (*value = 0; *at < n && b[*at] >= '0' && b[*at] <= '9'; (*at)++)
        *value = *value * 10 + (b[*at] - '0');
    return 1;
}

static int parse_ppm(player_t *p, const uint8_t *b, size_t n, media_t *m) {
    size_t at = 0;
    for (;;) {
        while (at < n && strchr(" \t\r\n", b[at])) at++;
        if (at >= n) break;
        int width, height, maxval;
        if (n - at < 2 || memcmp(b + at, "P6", 2)) return fail(p, R_UNSUPPORTED, "PPM 文件中有不是 P6 的图像。");
        at += 2;
        if (!ppm_number(b, n, &at, &width) || !ppm_number(b, n, &at, &height) || !ppm_number(b, n, &at, &maxval)
            || width <= 0 || height <= 0 || at >= n)
            return fail(p, R_UNSUPPORTED, "PPM 文件头无效。");
        if (maxval != 255) return fail(p, R_UNSUPPORTED, "只支持 maxval 为 255 的 PPM 文件。");
        if (m->frames && (width != m->width || height != m->height))
            return fail(p, R_UNSUPPORTED, "PPM 文件中的图像大小不一致。");
        at++;
        size_t frame_bytes = (size_t)width * height * 3;
        if (n - at < frame_bytes) return fail(p, R_UNSUPPORTED, "PPM 图像数据不完整。");
        m->width = width;
        m->height = height;
        m->rgb = realloc(m->rgb, frame_bytes * (m->frames + 1));
        memcpy(m->rgb + frame_bytes * m->frames++, b + at, frame_bytes);
        at += frame_bytes;
    }
    m->kind = MEDIA_VIDEO;
    m->duration = m->frames * FRAME_TICKS;
    return R_SUCCESS;
}

static int load_media(player_t *p, const char *path, media_t *m) {
    memset(m, 0, sizeof(*m));
    FILE *f = fopen(path, "rb");
    if (!f) return fail(p, R_FAILED, "无法打开“%s”：%s", path, strerror(errno));
    fseek(f, 0, SEEK_END);
    long size = ftell(f);
    fseek(f, 0, SEEK_SET);
    uint8_t *b = malloc(size > 0 ? size : 1);
    size_t n = fread(b, 1, size > 0 ? size : 0, f);
    fclose(f);
    int r;
    if (n >= 12 && !memcmp(b, "RIFF", 4) && !memcmp(b + 8, "WAVE", 4)) r = parse_wav(p, b, n, m);
    else if (n >= 2 && !memcmp(b, "P6", 2)) r = parse_ppm(p, b, n, m);
    else r = fail(p, R_UNSUPPORTED, "不支持“%s”的媒体格式。", path);
    free(b);
    if (r != R_SUCCESS) free_media(m);
    else m->file_size = (int64_t)n;
    return r;
}

/* Makes m the current media, stopped at its start. */
static void use_media(player_t *p, media_t *m) {
    free_media(&p->media);
    p->media = *m;
    p->has_media = 1;
    p->video_stream = m->kind == MEDIA_VIDEO ? 0 : -1;
    p->audio_stream = m->kind == MEDIA_AUDIO ? 0 : -1;
    p->base_position = 0;
    p->base_clock = clock_ticks();
    p->discarded_block = -1;
}

static void close_media(player_t *p) {
    free_media(&p->media);
    free_media(&p->external);
    p->has_media = p->has_external = 0;
    p->video_stream = p->audio_stream = -1;
    p->base_position = 0;
    for (int i = 0; i < p->title_count; i++) free(p->titles[i]);
    free(p->titles);
    p->titles = NULL;
    p->disc = p->title_count = p->menu = 0;
    p->title = p->button = -1;
    set_state(p, ST_NO_MEDIA);
}

static int compare_names(const void *a, const void *b) { return strcmp(*(char *const *)a, *(char *const *)b); }

static int open_disc(player_t *p, const char *path) {
    DIR *d = opendir(path);
    if (!d) return fail(p, R_FAILED, "无法打开“%s”：%s", path, strerror(errno));
    struct dirent *e;
    char **names = NULL;
    int count = 0;
    while ((e = readdir(d))) {
        if (e->d_name[0] == '.') continue;
        names = realloc(names, (count + 1) * sizeof(char *));
        if (asprintf(&names[count], "%s/%s", path, e->d_name) >= 0) count++;
    }
    closedir(d);
    qsort(names, count, sizeof(char *), compare_names);
    /* Files that are not media are skipped, not failures: the earlier last error stays. */
    char *last_error = p->last_error;
    p->last_error = NULL;
    media_t probe;
    for (int i = 0; i < count; i++) {
        struct stat st;
        if (stat(names[i], &st) == 0 && S_ISREG(st.st_mode) && load_media(p, names[i], &probe) == R_SUCCESS) {
            if (!p->title_count) use_media(p, &probe);
            else free_media(&probe);
            p->titles = realloc(p->titles, (p->title_count + 1) * sizeof(char *));
            p->titles[p->title_count++] = names[i];
        } else {
            free(names[i]);
        }
    }
    free(names);
    free(p->last_error);
    p->last_error = last_error;
    if (!p->title_count) return fail(p, R_UNSUPPORTED, "光盘“%s”中没有可播放的标题。", path);
    p->disc = 1;
    p->title = 0;
    p->menu = 1;
    p->button = 0;
    return R_SUCCESS;
}

static int play_title(player_t *p, int title) {
    media_t m;
    int r = load_media(p, p->titles[title], &m);
    if (r != R_SUCCESS) return r;
    use_media(p, &m);
    p->title = title;
    p->menu = 0;
    set_state(p, ST_STOPPED);
    set_state(p, ST_PLAYING);
    return R_SUCCESS;
}

static void media_info_json(player_t *p, text_t *t) {
    media_t *m = &p->media;
    int64_t bit_rate = m->duration > 0 ? m->file_size * 8 * TICKS_PER_SECOND / m->duration : 0;
    int video = m->kind == MEDIA_VIDEO;
    appendf(t, "{\"format\":\"%s\",\"formatLongName\":\"%s\",\"fileSize\":%lld,\"duration100ns\":%lld,"
               "\"bitRate\":%lld,\"staticImage\":%s,\"chapters\":[],\"streams\":[{\"index\":0,\"type\":\"%s\","
               "\"default\":true,\"lossless\":true,\"compressionMode\":\"lossless\",\"duration100ns\":%lld,",
            video ? "ppm" : "wav", video ? "Portable Pixmap (P6)" : "WAV / WAVE (Waveform Audio)",
            (long long)m->file_size, (long long)m->duration, (long long)bit_rate,
            video && m->frames == 1 ? "true" : "false", video ? "video" : "audio", (long long)m->duration);
    if (video)
        appendf(t, "\"codec\":\"ppm\",\"codecLongName\":\"PPM (Portable PixelMap) image\",\"width\":%d,\"height\":%d,"
                   "\"pixelFormat\":\"rgb24\",\"colorModel\":\"rgb\",\"bitDepth\":8,\"frameRateMode\":\"cfr\","
                   "\"averageFrameRateNumerator\":25,\"averageFrameRateDenominator\":1,"
                   "\"nominalFrameRateNumerator\":25,\"nominalFrameRateDenominator\":1,\"frames\":%lld,\"bitRate\":%lld}]}",
                m->width, m->height, (long long)m->frames, (long long)m->width * m->height * 24 * 25);
    else
        appendf(t, "\"codec\":\"pcm_s16le\",\"codecLongName\":\"PCM signed 16-bit little-endian\",\"sampleRate\":%d,"
                   "\"channels\":%d,\"channelLayout\":\"%s\",\"sampleFormat\":\"s16\",\"bitDepth\":16,"
                   "\"rawSampleBits\":16,\"frames\":%lld,\"bitRate\":%lld}]}",
                m->sample_rate, m->channels, m->channels == 1 ? "mono" : m->channels == 2 ? "stereo" : "multichannel",
                (long long)m->sample_frames, (long long)m->sample_rate * m->channels * 16);
}

/* ---- engine thread ---- */

static void *engine_thread(void *argument) {
    player_t *p = argument;
    pthread_mutex_lock(&p->lock);
    while (!p->quit) {
        if (p->state == ST_PLAYING && position(p) >= p->media.duration) {
            p->base_position = p->media.duration;
            post(p, EV_ENDED, "{\"position\":%lld}", (long long)p->media.duration);
            set_state(p, ST_STOPPED);
        }
        for (int i = 0; i < SLOT_COUNT; i++) {
            text_status_t *s = &p->slots[i].status;
            if (s->drawn != s->submitted) { s->drawn = s->submitted; s->frames++; }
        }
        while (p->event_count && !p->quit) {
            event_t e = p->events[0];
            memmove(p->events, p->events + 1, --p->event_count * sizeof(event_t));
            pthread_mutex_unlock(&p->lock);
            if (p->callback) p->callback(p->context, e.type, e.details);
            free(e.details);
            pthread_mutex_lock(&p->lock);
        }
        struct timespec until;
        clock_gettime(CLOCK_REALTIME, &until);
        until.tv_nsec += 10000000;
        if (until.tv_nsec >= 1000000000) { until.tv_sec++; until.tv_nsec -= 1000000000; }
        if (!p->quit && !p->event_count) pthread_cond_timedwait(&p->wake, &p->lock, &until);
    }
    pthread_mutex_unlock(&p->lock);
    return NULL;
}

/* ---- entry points ---- */

#define API __attribute__((visibility("default")))
#define ENTER(p) if (!(p)) return R_INVALID_ARGUMENT; pthread_mutex_lock(&(p)->lock); int r = R_SUCCESS
#define LEAVE(p) do { pthread_mutex_unlock(&(p)->lock); return r; } while (0)
#define NEED_MEDIA(p) if (!(p)->has_media) { r = fail(p, R_INVALID_STATE, "没有打开的媒体。"); LEAVE(p); }
#define NEED_VIDEO(p) NEED_MEDIA(p) if ((p)->video_stream < 0) { r = fail(p, R_UNSUPPORTED, "媒体没有视频。"); LEAVE(p); }

API player_t *DALTAVO3FP_Create(const config_t *config) {
    if (!config || config->size < sizeof(config_t)) return NULL;
    player_t *p = calloc(1, sizeof(player_t));
    pthread_mutex_init(&p->lock, NULL);
    pthread_cond_init(&p->wake, NULL);
    p->callback = config->callback;
    p->context = config->context;
    p->volume = 1.0f;
    p->video_stream = p->audio_stream = p->title = p->button = -1;
    p->discarded_block = -1;
    if (pthread_create(&p->thread, NULL, engine_thread, p)) { free(p); return NULL; }
    return p;
}

API void DALTAVO3FP_Destroy(player_t *p) {
    if (!p) return;
    pthread_mutex_lock(&p->lock);
    p->quit = 1;
    pthread_cond_signal(&p->wake);
    pthread_mutex_unlock(&p->lock);
    pthread_join(p->thread, NULL);
    close_media(p);
    for (size_t i = 0; i < p->event_count; i++) free(p->events[i].details);
    for (int i = 0; i < SLOT_COUNT; i++) free(p->slots[i].seen);
    free(p->events);
    free(p->last_error);
    pthread_mutex_destroy(&p->lock);
    pthread_cond_destroy(&p->wake);
    free(p);
}

API int DALTAVO3FP_Open(player_t *p, const char *path) {
    if (!path) return R_INVALID_ARGUMENT;
    ENTER(p);
    close_media(p);
    struct stat st;
    media_t m;
    if (stat(path, &st) != 0) r = fail(p, R_FAILED, "无法打开“%s”：%s", path, strerror(errno));
    else if (S_ISDIR(st.st_mode)) r = open_disc(p, path);
    else if ((r = load_media(p, path, &m)) == R_SUCCESS) use_media(p, &m);
    text_t t = { 0 };
    if (r == R_SUCCESS) {
        set_state(p, ST_STOPPED);
        appendf(&t, "{\"path\":");
        append_json_string(&t, path);
        appendf(&t, ",\"duration100ns\":%lld}", (long long)p->media.duration);
        post_owned(p, EV_OPENED, t.data);
    } else {
        close_media(p);
        appendf(&t, "{\"message\":");
        append_json_string(&t, p->last_error);
        appendf(&t, "}");
        post_owned(p, EV_ERROR, t.data);
    }
    r = R_SUCCESS; /* accepted: the outcome arrives as an event */
    LEAVE(p);
}

API int DALTAVO3FP_Close(player_t *p) {
    ENTER(p);
    close_media(p);
    LEAVE(p);
}

API int DALTAVO3FP_Play(player_t *p) {
    ENTER(p);
    NEED_MEDIA(p);
    if (p->state != ST_PLAYING) {
        if (p->base_position >= p->media.duration) p->base_position = 0;
        p->base_clock = clock_ticks();
        set_state(p, ST_PLAYING);
    }
    LEAVE(p);
}

API int DALTAVO3FP_Pause(player_t *p) {
    ENTER(p);
    NEED_MEDIA(p);
    p->base_position = position(p);
    set_state(p, ST_PAUSED);
    LEAVE(p);
}

API int DALTAVO3FP_Stop(player_t *p) {
    ENTER(p);
    NEED_MEDIA(p);
    p->base_position = 0;
    set_state(p, ST_STOPPED);
    LEAVE(p);
}

static media_t *audio_source(player_t *p) {
    if (p->has_external) return &p->external;
    return p->has_media && p->media.kind == MEDIA_AUDIO ? &p->media : NULL;
}

static int64_t audio_position(player_t *p) { return position(p) + (p->has_external ? p->external_offset : 0); }

static int64_t floor_divide(int64_t a, int64_t b) { return a >= 0 ? a / b : -((-a + b - 1) / b); }

API int DALTAVO3FP_DiscardAudioOutput(player_t *p) {
    ENTER(p);
    NEED_MEDIA(p);
    p->discarded_block = floor_divide(audio_position(p), PEAK_BLOCK_TICKS);
    LEAVE(p);
}

API int DALTAVO3FP_Seek(player_t *p, int64_t at) {
    ENTER(p);
    NEED_MEDIA(p);
    if (at < 0) r = fail(p, R_INVALID_ARGUMENT, "跳转位置不能为负。");
    else move_to(p, at < p->media.duration ? at : p->media.duration);
    LEAVE(p);
}

static int64_t current_frame(player_t *p) {
    int64_t frame = position(p) / FRAME_TICKS;
    return frame < p->media.frames ? frame : p->media.frames - 1;
}

/* Frame moves pause playback, as stepping through a playing video would be lost at once. */
static void move_to_frame(player_t *p, int64_t frame) {
    p->base_position = position(p);
    if (p->state == ST_PLAYING) set_state(p, ST_PAUSED);
    move_to(p, frame * FRAME_TICKS);
}

API int DALTAVO3FP_SeekFrame(player_t *p, int64_t frame) {
    ENTER(p);
    NEED_VIDEO(p);
    if (frame < 0) r = fail(p, R_INVALID_ARGUMENT, "帧序号不能为负。");
    else move_to_frame(p, frame < p->media.frames ? frame : p->media.frames - 1);
    LEAVE(p);
}

API int DALTAVO3FP_SeekKeyframe(player_t *p, int64_t at) {
    ENTER(p);
    NEED_VIDEO(p);
    int64_t frame = at / FRAME_TICKS < p->media.frames ? at / FRAME_TICKS : p->media.frames - 1;
    if (at < 0) r = fail(p, R_INVALID_ARGUMENT, "跳转位置不能为负。");
    else move_to_frame(p, frame - frame % KEYFRAME_INTERVAL);
    LEAVE(p);
}

API int DALTAVO3FP_StepFrame(player_t *p, int32_t direction) {
    ENTER(p);
    NEED_VIDEO(p);
    int64_t target = current_frame(p) + direction;
    if (direction != 1 && direction != -1) r = fail(p, R_INVALID_ARGUMENT, "步进方向必须是 1 或 -1。");
    else if (target < 0 || target >= p->media.frames) r = fail(p, R_INVALID_STATE, "已经是%s一帧。", direction < 0 ? "第" : "最后");
    else move_to_frame(p, target);
    LEAVE(p);
}

API int DALTAVO3FP_StepKeyframe(player_t *p, int32_t direction) {
    ENTER(p);
    NEED_VIDEO(p);
    int64_t frame = current_frame(p);
    int64_t target = direction > 0 ? (frame / KEYFRAME_INTERVAL + 1) * KEYFRAME_INTERVAL
                                   : (frame - 1) / KEYFRAME_INTERVAL * KEYFRAME_INTERVAL;
    if (direction != 1 && direction != -1) r = fail(p, R_INVALID_ARGUMENT, "步进方向必须是 1 或 -1。");
    else if (frame + direction < 0 || target >= p->media.frames) r = fail(p, R_INVALID_STATE, "没有%s关键帧。", direction < 0 ? "上一个" : "下一个");
    else move_to_frame(p, target);
    LEAVE(p);
}

API int DALTAVO3FP_SelectVideoStream(player_t *p, int32_t index) {
    ENTER(p);
    NEED_MEDIA(p);
    if (index != 0 || p->media.kind != MEDIA_VIDEO) r = fail(p, R_INVALID_ARGUMENT, "流 %d 不是视频流。", index);
    else p->video_stream = index;
    LEAVE(p);
}

API int DALTAVO3FP_SelectAudioStream(player_t *p, int32_t index) {
    ENTER(p);
    NEED_MEDIA(p);
    if (index != 0 || p->media.kind != MEDIA_AUDIO) r = fail(p, R_INVALID_ARGUMENT, "流 %d 不是音频流。", index);
    else p->audio_stream = index;
    LEAVE(p);
}

API int DALTAVO3FP_LoadExternalAudio(player_t *p, const char *path, int32_t stream, int64_t offset) {
    if (!path) return R_INVALID_ARGUMENT;
    ENTER(p);
    NEED_MEDIA(p);
    media_t m;
    if ((r = load_media(p, path, &m)) != R_SUCCESS) LEAVE(p);
    if (m.kind != MEDIA_AUDIO) r = fail(p, R_UNSUPPORTED, "“%s”没有音频流。", path);
    else if (stream != -1 && stream != 0) r = fail(p, R_INVALID_ARGUMENT, "“%s”没有音频流 %d。", path, stream);
    if (r != R_SUCCESS) { free_media(&m); LEAVE(p); }
    free_media(&p->external);
    p->external = m;
    p->has_external = 1;
    p->external_offset = offset;
    p->discarded_block = -1;
    LEAVE(p);
}

API int DALTAVO3FP_SetExternalAudioOffset(player_t *p, int64_t offset) {
    ENTER(p);
    if (!p->has_external) r = fail(p, R_INVALID_STATE, "没有加载外部音轨。");
    else p->external_offset = offset;
    LEAVE(p);
}

API int DALTAVO3FP_ClearExternalAudio(player_t *p) {
    ENTER(p);
    free_media(&p->external);
    p->has_external = 0;
    p->discarded_block = -1;
    LEAVE(p);
}

API int DALTAVO3FP_GetAudioPeakLevels(player_t *p, peaks_t *out) {
    if (!out || out->size < sizeof(peaks_t)) return R_INVALID_ARGUMENT;
    ENTER(p);
    media_t *m = audio_source(p);
    int channels = m ? (m->channels < 8 ? m->channels : 8) : 0;
    memset(out->peak, 0, sizeof(out->peak));
    memset(out->input_peak, 0, sizeof(out->input_peak));
    out->channels = out->input_channels = (uint32_t)channels;
    if (m) {
        int64_t at = audio_position(p);
        int64_t first = floor_divide(at * m->sample_rate, TICKS_PER_SECOND);
        int64_t last = first + m->sample_rate / 50;
        float gain = p->muted || floor_divide(at, PEAK_BLOCK_TICKS) == p->discarded_block ? 0.0f : p->volume;
        for (int c = 0; c < channels; c++) {
            int peak = 0;
            for (int64_t i = first < 0 ? 0 : first; i < last && i < m->sample_frames; i++) {
                int v = abs(m->samples[i * m->channels + c]);
                if (v > peak) peak = v;
            }
            out->input_peak[c] = peak / 32768.0f;
            out->peak[c] = out->input_peak[c] * gain;
        }
    }
    LEAVE(p);
}

API int DALTAVO3FP_SetVolume(player_t *p, float volume, uint32_t muted) {
    ENTER(p);
    if (!(volume >= 0.0f && volume <= 1.0f)) r = fail(p, R_INVALID_ARGUMENT, "音量必须在 0 到 1 之间。");
    else { p->volume = volume; p->muted = muted != 0; }
    LEAVE(p);
}

API int DALTAVO3FP_SetColorMode(player_t *p, uint32_t mode, float sdr_peak, float hdr_peak, float paper_white, uint32_t force_hdr) {
    ENTER(p);
    if (mode > 2 || !(sdr_peak > 0 && hdr_peak > 0 && paper_white > 0) || isinf(sdr_peak) || isinf(hdr_peak) || isinf(paper_white))
        r = fail(p, R_INVALID_ARGUMENT, "色彩模式或亮度无效。");
    else {
        p->color_mode = mode;
        p->sdr_peak_nits = sdr_peak;
        p->hdr_peak_nits = hdr_peak;
        p->paper_white_nits = paper_white;
        p->force_hdr = force_hdr != 0;
        post(p, EV_COLOR_MODE, "{\"mode\":%u,\"sdrPeakNits\":%g,\"hdrPeakNits\":%g,\"paperWhiteNits\":%g,\"forceHdr\":%s}",
             mode, sdr_peak, hdr_peak, paper_white, force_hdr ? "true" : "false");
    }
    LEAVE(p);
}

API int DALTAVO3FP_SetAudioExclusiveMode(player_t *p, uint32_t exclusive) {
    ENTER(p);
    p->exclusive = exclusive != 0;
    post(p, EV_DEVICE, "{\"exclusive\":%s}", exclusive ? "true" : "false");
    LEAVE(p);
}

API int DALTAVO3FP_SetOutputWindow(player_t *p, void *window) {
    ENTER(p);
    p->output_window = window;
    LEAVE(p);
}

API int DALTAVO3FP_SetInteractiveMove(player_t *p, uint32_t enabled) {
    ENTER(p);
    p->interactive_move = enabled != 0;
    LEAVE(p);
}

API int DALTAVO3FP_Set360View(player_t *p, uint32_t enabled, float yaw, float pitch, float field_of_view) {
    ENTER(p);
    if (!(field_of_view > 0 && field_of_view < 180) || !isfinite(yaw) || !isfinite(pitch))
        r = fail(p, R_INVALID_ARGUMENT, "360 视角无效。");
    else {
        p->view_360 = enabled != 0;
        p->yaw = yaw;
        p->pitch = pitch;
        p->field_of_view = field_of_view;
    }
    LEAVE(p);
}

API int DALTAVO3FP_GetSnapshot(player_t *p, snapshot_t *out) {
    if (!out || out->size < sizeof(snapshot_t)) return R_INVALID_ARGUMENT;
    ENTER(p);
    out->state = (uint32_t)p->state;
    out->video_stream = p->video_stream;
    out->position = position(p);
    LEAVE(p);
}

API int DALTAVO3FP_ReadVideoPixel(player_t *p, pixel_probe_t *probe) {
    if (!probe || probe->size < sizeof(pixel_probe_t)) return R_INVALID_ARGUMENT;
    ENTER(p);
    NEED_VIDEO(p);
    if (probe->x >= (uint32_t)p->media.width || probe->y >= (uint32_t)p->media.height) {
        r = fail(p, R_INVALID_ARGUMENT, "像素 (%u, %u) 在画面之外。", probe->x, probe->y);
        LEAVE(p);
    }
    const uint8_t *rgb = p->media.rgb + (((size_t)current_frame(p) * p->media.height + probe->y) * p->media.width + probe->x) * 3;
    probe->alpha = 1.0f;
    probe->red = rgb[0] / 255.0f;
    probe->green = rgb[1] / 255.0f;
    probe->blue = rgb[2] / 255.0f;
    LEAVE(p);
}

/* flags 1: the disc menu layer, transparent but for the selected button's row. */
API int DALTAVO3FP_CopySdrFrame(player_t *p, uint8_t *out, uint32_t size, uint32_t *width, uint32_t *height, uint32_t flags) {
    if (!width || !height) return R_INVALID_ARGUMENT;
    ENTER(p);
    int menu = flags & 1;
    if (menu && !p->disc) r = fail(p, R_INVALID_STATE, "没有打开光盘。");
    else if (menu && !p->menu) r = fail(p, R_INVALID_STATE, "光盘菜单没有显示。");
    else if (!menu && (!p->has_media || p->video_stream < 0)) r = fail(p, R_INVALID_STATE, "没有视频画面。");
    if (r != R_SUCCESS) LEAVE(p);
    uint32_t w = menu ? MENU_WIDTH : (uint32_t)p->media.width, h = menu ? MENU_HEIGHT : (uint32_t)p->media.height;
    *width = w;
    *height = h;
    if (!out || size < w * h * 4) { r = R_BUFFER_TOO_SMALL; LEAVE(p); }
    const uint8_t *rgb = menu ? NULL : p->media.rgb + (size_t)current_frame(p) * w * h * 3;
    for (uint32_t y = 0; y < h; y++) {
        int selected = menu && (int)(y * (uint32_t)p->title_count / h) == p->button;
        for (uint32_t x = 0; x < w; x++) {
            uint8_t *o = out + ((size_t)y * w + x) * 4;
            if (menu) { memset(o, selected ? 255 : 0, 4); continue; }
            const uint8_t *i = rgb + ((size_t)y * w + x) * 3;
            o[0] = i[2]; o[1] = i[1]; o[2] = i[0]; o[3] = 255;
        }
    }
    LEAVE(p);
}

static int text_reply(const char *s, char *out, uint32_t size, uint32_t *required) {
    uint32_t n = (uint32_t)strlen(s) + 1;
    if (required) *required = n;
    if (!out || size < n) return R_BUFFER_TOO_SMALL;
    memcpy(out, s, n);
    return R_SUCCESS;
}

API int DALTAVO3FP_GetLastError(player_t *p, char *out, uint32_t size, uint32_t *required) {
    ENTER(p);
    r = text_reply(p->last_error ? p->last_error : "", out, size, required);
    LEAVE(p);
}

API int DALTAVO3FP_GetMediaInfo(player_t *p, char *out, uint32_t size, uint32_t *required) {
    ENTER(p);
    text_t t = { 0 };
    if (p->has_media) media_info_json(p, &t);
    r = text_reply(t.data ? t.data : "", out, size, required);
    free(t.data);
    LEAVE(p);
}

API int DALTAVO3FP_GetDiscStatus(player_t *p, char *out, uint32_t size, uint32_t *required) {
    ENTER(p);
    text_t t = { 0 };
    appendf(&t, "{\"open\":%s,\"title\":%d,\"titleCount\":%d,\"menu\":%s,\"button\":%d}",
            p->disc ? "true" : "false", p->title, p->title_count, p->menu ? "true" : "false", p->button);
    r = text_reply(t.data, out, size, required);
    free(t.data);
    LEAVE(p);
}

API int DALTAVO3FP_DiscNavigate(player_t *p, int32_t command, int32_t argument, int32_t y) {
    ENTER(p);
    int needs_menu = command == NAV_UP || command == NAV_DOWN || command == NAV_ACTIVATE || command == NAV_POINT;
    if (!p->disc) r = fail(p, R_INVALID_STATE, "没有打开光盘。");
    else if (needs_menu && !p->menu) r = fail(p, R_INVALID_STATE, "光盘菜单没有显示。");
    else if (command == NAV_MENU) p->menu = 1;
    else if (command == NAV_UP) p->button = p->button > 0 ? p->button - 1 : 0;
    else if (command == NAV_DOWN) p->button = p->button + 1 < p->title_count ? p->button + 1 : p->title_count - 1;
    else if (command == NAV_ACTIVATE) r = play_title(p, p->button);
    else if (command == NAV_TITLE && argument >= 0 && argument < p->title_count) r = play_title(p, argument);
    else if (command == NAV_POINT && argument >= 0 && argument < MENU_WIDTH && y >= 0 && y < MENU_HEIGHT)
        p->button = y * p->title_count / MENU_HEIGHT;
    else r = fail(p, R_INVALID_ARGUMENT, "光盘命令 %d 的参数无效。", command);
    LEAVE(p);
}

static int seen_before(slot_t *slot, uint64_t id) {
    for (size_t i = 0; i < slot->seen_count; i++)
        if (slot->seen[i] == id) return 1;
    if (slot->seen_count == slot->seen_capacity) {
        slot->seen_capacity = slot->seen_capacity ? slot->seen_capacity * 2 : 64;
        slot->seen = realloc(slot->seen, slot->seen_capacity * sizeof(uint64_t));
    }
    slot->seen[slot->seen_count++] = id;
    return 0;
}

/* Copies what it needs during the call: the pointers in the layer are not kept. */
API int DALTAVO3FP_SetTimedTextLayer(player_t *p, const text_layer_t *layer) {
    if (!layer) return R_INVALID_ARGUMENT;
    ENTER(p);
    if (layer->size < sizeof(text_layer_t) || layer->slot >= SLOT_COUNT || layer->canvas_width < 0 || layer->canvas_height < 0
        || (layer->command_count && (!layer->commands || layer->command_size < sizeof(text_command_t)))) {
        r = fail(p, R_INVALID_ARGUMENT, "定时文字图层无效。");
        LEAVE(p);
    }
    for (uint32_t i = 0; i < layer->command_count; i++) {
        const text_command_t *c = (const text_command_t *)(layer->commands + (size_t)i * layer->command_size);
        if (c->is_bitmap ? !c->pixels || c->bitmap_width <= 0 || c->bitmap_height <= 0 || c->bitmap_stride < c->bitmap_width * 4
                         : !c->text || !c->font) {
            r = fail(p, R_INVALID_ARGUMENT, "定时文字命令 %u 无效。", i);
            LEAVE(p);
        }
    }
    slot_t *slot = &p->slots[layer->slot];
    double visible = 0;
    for (uint32_t i = 0; i < layer->command_count; i++) {
        const text_command_t *c = (const text_command_t *)(layer->commands + (size_t)i * layer->command_size);
        double left = fmax(c->x, 0), top = fmax(c->y, 0);
        double right = fmin((double)c->x + c->width, layer->canvas_width), bottom = fmin((double)c->y + c->height, layer->canvas_height);
        if (right > left && bottom > top) visible += (right - left) * (bottom - top);
        if (c->content_id && seen_before(slot, c->content_id)) slot->status.cache_hits++;
        else slot->status.cache_misses++;
    }
    slot->status.submitted = layer->sequence;
    slot->status.command_count = layer->command_count;
    slot->status.canvas_width = (uint32_t)layer->canvas_width;
    slot->status.canvas_height = (uint32_t)layer->canvas_height;
    slot->status.visible_pixels = (uint64_t)llround(visible);
    pthread_cond_signal(&p->wake);
    LEAVE(p);
}

static int read_status(player_t *p, int slot, text_status_t *out) {
    if (!out || out->size < sizeof(text_status_t)) return R_INVALID_ARGUMENT;
    ENTER(p);
    uint32_t size = out->size, version = out->version;
    *out = p->slots[slot].status;
    out->size = size;
    out->version = version;
    LEAVE(p);
}

API int DALTAVO3FP_GetTimedTextStatus(player_t *p, text_status_t *out) { return read_status(p, 0, out); }
API int DALTAVO3FP_GetDanmakuStatus(player_t *p, text_status_t *out) { return read_status(p, 1, out); }
API int DALTAVO3FP_GetLyricsStatus(player_t *p, text_status_t *out) { return read_status(p, 3, out); }
