/*
 * Stand-in for MLConverterCore5.dll, the native converter library that MLConverter5 (004) calls
 * to convert one audio file into AAC or WMA (Convert). It is built as a shared library under that
 * file name beside MLConverter5.exe and runs Debian's ffmpeg to do the conversion.
 */
#include <signal.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <sys/wait.h>
#include <time.h>
#include <unistd.h>

/* LoggingAudioFormat.FileFormat numbers (GaldeLio.MLCore5), as written into the job file */
#define FORMAT_WMA 3
#define FORMAT_AAC 4

/* Results of Convert */
#define CONVERT_OK 0
#define CONVERT_INVALID_FORMAT 1
#define CONVERT_START_FAILED 2
#define CONVERT_TIMEOUT 3
#define CONVERT_FAILED 4

/* The paths arrive as UTF-16 (LPWStr); ffmpeg takes UTF-8. The caller frees the result. */
static char *utf16_to_utf8(const uint16_t *s)
{
    size_t n = 0;
    while (s[n]) n++;
    char *out = malloc(n * 3 + 1), *p = out;
    for (size_t i = 0; i < n; i++) {
        uint32_t c = s[i];
        if (c >= 0xD800 && c < 0xDC00 && s[i + 1] >= 0xDC00 && s[i + 1] < 0xE000)
            c = 0x10000 + ((c - 0xD800) << 10) + (s[++i] - 0xDC00);
        if (c < 0x80) {
            *p++ = (char)c;
        } else if (c < 0x800) {
            *p++ = (char)(0xC0 | c >> 6);
            *p++ = (char)(0x80 | (c & 0x3F));
        } else if (c < 0x10000) {
            *p++ = (char)(0xE0 | c >> 12);
            *p++ = (char)(0x80 | (c >> 6 & 0x3F));
            *p++ = (char)(0x80 | (c & 0x3F));
        } else {
            *p++ = (char)(0xF0 | c >> 18);
            *p++ = (char)(0x80 | (c >> 12 & 0x3F));
            *p++ = (char)(0x80 | (c >> 6 & 0x3F));
            *p++ = (char)(0x80 | (c & 0x3F));
        }
    }
    *p = 0;
    return out;
}

static int run(char *const argv[], uint32_t timeoutMs)
{
    pid_t pid = fork();
    if (pid < 0) return CONVERT_START_FAILED;
    if (pid == 0) {
        execvp(argv[0], argv);
        _exit(127);
    }
    struct timespec start, now;
    clock_gettime(CLOCK_MONOTONIC, &start);
    int status;
    while (waitpid(pid, &status, WNOHANG) == 0) {
        clock_gettime(CLOCK_MONOTONIC, &now);
        if ((now.tv_sec - start.tv_sec) * 1000 + (now.tv_nsec - start.tv_nsec) / 1000000 > timeoutMs) {
            kill(pid, SIGKILL);
            waitpid(pid, &status, 0);
            return CONVERT_TIMEOUT;
        }
        usleep(20000);
    }
    if (!WIFEXITED(status)) return CONVERT_FAILED;
    if (WEXITSTATUS(status) == 127) return CONVERT_START_FAILED;
    return WEXITSTATUS(status) == 0 ? CONVERT_OK : CONVERT_FAILED;
}

/*
 * Converts inPath into outPath as AAC (ADTS) or WMA (ASF) at the given rate, channels and kbps.
 * ffmpeg reads the input's format, rate and channels from the file itself, and bits per sample do
 * not apply to AAC or WMA. A stop time after the start time (100 ns units) converts only that part.
 * delayMs is waited before the conversion starts; after timeoutMs it is stopped.
 */
int Convert(const uint16_t *outPath, const uint16_t *inPath, int inFormat, int outFormat, int inFrequency,
            int inChannels, int outFrequency, int outBits, int outChannels, int outKbps,
            int64_t *sourceMediaStart, int64_t *sourceMediaStop, uint32_t delayMs, uint32_t timeoutMs)
{
    const char *codec, *container;
    if (outFormat == FORMAT_AAC) {
        codec = "aac";
        container = "adts";
    } else if (outFormat == FORMAT_WMA) {
        codec = "wmav2";
        container = "asf";
    } else {
        return CONVERT_INVALID_FORMAT;
    }

    char *in = utf16_to_utf8(inPath), *out = utf16_to_utf8(outPath);
    char rate[16], channels[16], kbps[24], from[32], to[32];
    snprintf(rate, sizeof rate, "%d", outFrequency);
    snprintf(channels, sizeof channels, "%d", outChannels);
    snprintf(kbps, sizeof kbps, "%dk", outKbps);
    snprintf(from, sizeof from, "%.3f", *sourceMediaStart / 1e7);
    snprintf(to, sizeof to, "%.3f", *sourceMediaStop / 1e7);

    char *argv[32];
    int a = 0;
    argv[a++] = "ffmpeg";
    argv[a++] = "-hide_banner";
    argv[a++] = "-loglevel";
    argv[a++] = "error";
    argv[a++] = "-nostdin";
    argv[a++] = "-y";
    if (*sourceMediaStop > *sourceMediaStart) {
        argv[a++] = "-ss";
        argv[a++] = from;
        argv[a++] = "-to";
        argv[a++] = to;
    }
    argv[a++] = "-i";
    argv[a++] = in;
    argv[a++] = "-vn";
    argv[a++] = "-ar";
    argv[a++] = rate;
    argv[a++] = "-ac";
    argv[a++] = channels;
    argv[a++] = "-c:a";
    argv[a++] = (char *)codec;
    argv[a++] = "-b:a";
    argv[a++] = kbps;
    argv[a++] = "-f";
    argv[a++] = (char *)container;
    argv[a++] = out;
    argv[a] = NULL;

    usleep(delayMs * 1000);
    int ret = run(argv, timeoutMs);
    free(in);
    free(out);
    return ret;
}
