/* Stand-in for the native speech engine vo-ce.dll (text to speech, recognition, training,
   recording, licence, FTP). It speaks and recognises nothing: every call appends one line to the
   trace (VOCE_TRACE, else standard error), its name and its text arguments, tab-separated, with
   paths turned from \ to /. A sentence lasts a short time on its own thread; its end, and the stop
   of the recognition, are posted to the window as the engine's messages. Saved profiles,
   dictionaries and recordings are blank placeholder files. The licence check always refuses.
   FTP transfers are real, through libcurl. */
#define _GNU_SOURCE
#include <curl/curl.h>
#include <pthread.h>
#include <spawn.h>
#include <stdint.h>
#include <string.h>
#include <sys/file.h>
#include <time.h>
#include "trace.h"

#define WM_TTS_END 0x401
#define WM_ASR_STOPPED 0x402
#define SENTENCE_MS 150
#define STOP_MS 50

extern int PostMessageW(intptr_t hwnd, uint32_t message, intptr_t wParam, intptr_t lParam);
extern char **environ;

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static int speaking, sentence, asr_started, mic_volume = 50;
static char recording[1024];

static const char *text(const char *s) { return s ? s : ""; }

static char *unix_path(const char *s, char *out, size_t size)
{
    snprintf(out, size, "%s", text(s));
    for (char *p = out; *p; p++) if (*p == '\\') *p = '/';
    return out;
}

static char *from_utf16(const uint16_t *s, char *out, size_t size)
{
    size_t n = 0;
    for (; s && *s && n + 4 < size; s++) {
        uint32_t c = *s;
        if (c >= 0xD800 && c < 0xDC00 && s[1] >= 0xDC00 && s[1] < 0xE000) c = 0x10000 + ((c - 0xD800) << 10) + (*++s - 0xDC00);
        if (c < 0x80) out[n++] = c;
        else if (c < 0x800) { out[n++] = 0xC0 | c >> 6; out[n++] = 0x80 | (c & 0x3F); }
        else if (c < 0x10000) { out[n++] = 0xE0 | c >> 12; out[n++] = 0x80 | (c >> 6 & 0x3F); out[n++] = 0x80 | (c & 0x3F); }
        else { out[n++] = 0xF0 | c >> 18; out[n++] = 0x80 | (c >> 12 & 0x3F); out[n++] = 0x80 | (c >> 6 & 0x3F); out[n++] = 0x80 | (c & 0x3F); }
    }
    out[n] = 0;
    return out;
}

static void sleep_ms(int ms)
{
    struct timespec t = { ms / 1000, (ms % 1000) * 1000000L };
    nanosleep(&t, NULL);
}

static int blank_file(const char *path)
{
    char p[1024];
    FILE *f = fopen(unix_path(path, p, sizeof p), "wb");
    if (!f) return -1;
    fclose(f);
    return 0;
}

/* Text to speech */

int InitializeTTS(intptr_t hwnd, const uint16_t *tlw, int fullduplex)
{
    char t[1024];
    trace("InitializeTTS\t%s", from_utf16(tlw, t, sizeof t));
    return 0;
}

int UninitializeTTS(intptr_t hwnd)
{
    trace("UninitializeTTS");
    return 0;
}

typedef struct { intptr_t hwnd; int sentence; } speech;

static void *speak(void *arg)
{
    speech *s = arg;
    sleep_ms(SENTENCE_MS);
    pthread_mutex_lock(&lock);
    int ended = speaking && sentence == s->sentence;
    if (ended) speaking = 0;
    pthread_mutex_unlock(&lock);
    if (ended) PostMessageW(s->hwnd, WM_TTS_END, 0, 0);
    free(s);
    return NULL;
}

int SpeakTTSUnicode(intptr_t hwnd, const uint16_t *str, int len, const char *licence, int priority)
{
    char t[4000];
    pthread_t th;
    trace("SpeakTTSUnicode\t%s", from_utf16(str, t, sizeof t));
    speech *s = malloc(sizeof *s);
    pthread_mutex_lock(&lock);
    speaking = 1;
    s->hwnd = hwnd;
    s->sentence = ++sentence;
    pthread_mutex_unlock(&lock);
    pthread_create(&th, NULL, speak, s);
    pthread_detach(th);
    return 0;
}

int StopSpeaking(intptr_t hwnd)
{
    trace("StopSpeaking");
    pthread_mutex_lock(&lock);
    int ended = speaking;
    speaking = 0;
    pthread_mutex_unlock(&lock);
    if (ended) PostMessageW(hwnd, WM_TTS_END, 0, 0);
    return 0;
}

/* Recognition */

int InitASR(intptr_t hwnd, const char *dat, const char *grammar, const char *profile, const char *rule, int maxword)
{
    char d[1024], g[1024], p[1024];
    trace("InitASR\t%s\t%s\t%s\t%s", unix_path(dat, d, sizeof d), unix_path(grammar, g, sizeof g),
          unix_path(profile, p, sizeof p), text(rule));
    return 0;
}

int InitASRBNF(intptr_t hwnd, const char *dat, const char *bnf, const char *dictionary, const char *profile,
               const char *rule, int maxword, int backbuffer, int priority, int stopprofile)
{
    char d[1024], b[1024], c[1024], p[1024];
    trace("InitASRBNF\t%s\t%s\t%s\t%s\t%s", unix_path(dat, d, sizeof d), unix_path(bnf, b, sizeof b),
          unix_path(dictionary, c, sizeof c), unix_path(profile, p, sizeof p), text(rule));
    return 0;
}

int UninitASR(intptr_t hwnd)
{
    trace("UninitASR");
    pthread_mutex_lock(&lock);
    asr_started = 0;
    pthread_mutex_unlock(&lock);
    return 0;
}

int StartASR(intptr_t hwnd, const char *rule, int priority, int quantum, int buffers)
{
    trace("StartASR\t%s", text(rule));
    pthread_mutex_lock(&lock);
    asr_started = 1;
    pthread_mutex_unlock(&lock);
    return 0;
}

static void *report_stop(void *hwnd)
{
    sleep_ms(STOP_MS);
    PostMessageW((intptr_t)hwnd, WM_ASR_STOPPED, 0, 0);
    return NULL;
}

/* The recognition ends on its own thread, which then reports the stop, also when none was started. */
int StopASR(intptr_t hwnd)
{
    pthread_t th;
    trace("StopASR");
    pthread_mutex_lock(&lock);
    asr_started = 0;
    pthread_mutex_unlock(&lock);
    if (pthread_create(&th, NULL, report_stop, (void *)hwnd) == 0) pthread_detach(th);
    return 0;
}

int GetASRState(intptr_t hwnd)
{
    pthread_mutex_lock(&lock);
    int started = asr_started;
    pthread_mutex_unlock(&lock);
    return started;
}

int ChangeRuleASR(intptr_t hwnd, const char *rule)
{
    trace("ChangeRuleASR\t%s", text(rule));
    return 0;
}

int SetASRParam(int id, int value)
{
    trace("SetASRParam\t%d\t%d", id, value);
    return 0;
}

int GetParams(void)
{
    trace("GetParams");
    return 0;
}

int SetBonus(const char *number, int bonus)
{
    trace("SetBonus\t%s\t%d", text(number), bonus);
    return 0;
}

int ChangeAmpli(int ampli)
{
    trace("ChangeAmpli\t%d", ampli);
    return 0;
}

int ChangeSpeakerProfileAdaptation(int state)
{
    trace("ChangeSpeakerProfileAdaptation\t%d", state);
    return 0;
}

int GetVolumeMic(intptr_t hwnd)
{
    trace("GetVolumeMic");
    return mic_volume;
}

int SetVolumeMic(intptr_t hwnd, int volume)
{
    trace("SetVolumeMic\t%d", volume);
    mic_volume = volume;
    return 0;
}

/* Training, recording and recognition from samples */

int StartTraining(const char *profile, const char *grammar)
{
    char p[1024], g[1024];
    trace("StartTraining\t%s\t%s", unix_path(profile, p, sizeof p), unix_path(grammar, g, sizeof g));
    return 0;
}

int StartTrainingBNF(const char *profile, const char *bnf)
{
    char p[1024], b[1024];
    trace("StartTrainingBNF\t%s\t%s", unix_path(profile, p, sizeof p), unix_path(bnf, b, sizeof b));
    return 0;
}

int SetWordToTrain(const char *word)
{
    trace("SetWordToTrain\t%s", text(word));
    return 0;
}

int StopTraining(void)
{
    trace("StopTraining");
    return 0;
}

int SaveSpa(const char *path)
{
    char p[1024];
    trace("SaveSpa\t%s", unix_path(path, p, sizeof p));
    return blank_file(path);
}

int SaveDct(const char *path)
{
    char p[1024];
    trace("SaveDct\t%s", unix_path(path, p, sizeof p));
    return blank_file(path);
}

int StartRecording(intptr_t size, const char *path)
{
    trace("StartRecording\t%s", unix_path(path, recording, sizeof recording));
    return 0;
}

int StopRecording(void)
{
    trace("StopRecording\t%s", recording);
    return recording[0] ? blank_file(recording) : -1;
}

int RecognizeFromSamples(const char *path)
{
    char p[1024];
    trace("RecognizeFromSamples\t%s", unix_path(path, p, sizeof p));
    return 0;
}

int SamplesTrackSeek(int seek, int ampli)
{
    trace("SamplesTrackSeek\t%d\t%d", seek, ampli);
    return 0;
}

/* Licence: no key passes. */

int CheckSerialNumber(const char *licence)
{
    trace("CheckSerialNumber\t%s", text(licence));
    return -1;
}

int GetMachineId(intptr_t hwnd, char *id)
{
    char line[64] = "";
    FILE *f = fopen("/etc/machine-id", "r");
    if (!f || !fgets(line, sizeof line, f)) gethostname(line, sizeof line);
    if (f) fclose(f);
    line[strcspn(line, "\r\n")] = 0;
    line[20] = 0;
    strcpy(id, line);
    trace("GetMachineId\t%s", id);
    return 0;
}

/* FTP: the server is host[:port]; 1 on success, 0 on failure. */

static int ftp(const char *local, const char *remote, const char *server, const char *user, const char *pwd, int upload)
{
    char path[1024], part[1100], url[2048], r[1024];
    unix_path(local, path, sizeof path);
    snprintf(url, sizeof url, "ftp://%s/%s", text(server), unix_path(remote, r, sizeof r));
    snprintf(part, sizeof part, "%s.part", path);
    FILE *f = fopen(upload ? path : part, upload ? "rb" : "wb");
    CURL *c = f ? curl_easy_init() : NULL;
    CURLcode res = CURLE_FAILED_INIT;
    if (c) {
        curl_easy_setopt(c, CURLOPT_URL, url);
        if (user && *user) {
            curl_easy_setopt(c, CURLOPT_USERNAME, user);
            curl_easy_setopt(c, CURLOPT_PASSWORD, text(pwd));
        }
        curl_easy_setopt(c, CURLOPT_CONNECTTIMEOUT, 10L);
        if (upload) {
            curl_easy_setopt(c, CURLOPT_UPLOAD, 1L);
            curl_easy_setopt(c, CURLOPT_READDATA, f);
        } else {
            curl_easy_setopt(c, CURLOPT_WRITEDATA, f);
        }
        res = curl_easy_perform(c);
        curl_easy_cleanup(c);
    }
    if (f) fclose(f);
    if (!upload) {
        if (res == CURLE_OK) rename(part, path);
        else unlink(part);
    }
    return res == CURLE_OK;
}

int getFTPFileBase(const char *local, const char *remote, const char *server, const char *user, const char *pwd)
{
    char p[1024];
    trace("getFTPFileBase\t%s\t%s\t%s", unix_path(local, p, sizeof p), text(remote), text(server));
    return ftp(local, remote, server, user, pwd, 0);
}

int putFTPFileBase(const char *local, const char *remote, const char *server, const char *user, const char *pwd)
{
    char p[1024];
    trace("putFTPFileBase\t%s\t%s\t%s", unix_path(local, p, sizeof p), text(remote), text(server));
    return ftp(local, remote, server, user, pwd, 1);
}

/* Programs */

/* 0 for the one process that holds the lock file, else ERROR_ALREADY_EXISTS. */
int SetMutex(intptr_t hwnd)
{
    static int fd = -1;
    char path[1024];
    trace("SetMutex");
    if (fd >= 0) return 0;
    const char *tmp = getenv("TMPDIR");
    snprintf(path, sizeof path, "%s/vo-ce.lock", tmp && *tmp ? tmp : "/tmp");
    int f = open(path, O_RDWR | O_CREAT, 0644);
    if (f < 0) return 183;
    if (flock(f, LOCK_EX | LOCK_NB) != 0) {
        close(f);
        return 183;
    }
    fd = f;
    return 0;
}

int StartProgram(const char *program, const char *parameter)
{
    char p[1024];
    pid_t pid;
    unix_path(program, p, sizeof p);
    trace("StartProgram\t%s\t%s", p, text(parameter));
    char *argv[] = { p, (char *)text(parameter), NULL };
    if (!*argv[1]) argv[1] = NULL;
    return posix_spawnp(&pid, p, NULL, NULL, argv, environ) == 0;
}

/* Remote desktop client */

int startRDP(intptr_t hwnd, const uint16_t *text16, int len)
{
    char t[1024];
    trace("startRDP\t%s", from_utf16(text16, t, sizeof t));
    return 0;
}

int stopRDP(void)
{
    trace("stopRDP");
    return 0;
}
