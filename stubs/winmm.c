/* Stand-in for the Windows multimedia library (winmm.dll), MIDI part only: one plain MIDI
 * output device and one input device.
 * Output: every message sent is written, in order, as one line of hex to the file named by
 * WINMM_MIDI_OUT (standard error when unset): a short message as its packed value, a long
 * message as "L" and its bytes.
 * Input: after midiInStart, each line of the file named by WINMM_MIDI_IN (a packed short
 * message in hex) is handed to the callback given to midiInOpen, as MIM_DATA, with the
 * milliseconds since midiInStart as its time. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <stdint.h>
#include <pthread.h>
#include <time.h>

typedef int (*midi_callback)(int handle, int msg, int instance, int param1, int param2);

static midi_callback in_callback;
static int in_instance;
static pthread_t in_thread;
static int in_running;
static struct timespec in_start;

#define MIM_DATA 0x3C3

static void put_label(void *caps, int size, int unicode_size, int offset, const char *name)
{
    unsigned char *p = (unsigned char *)caps;
    memset(p, 0, size);
    if (size >= unicode_size) {
        for (int i = 0; name[i] && i < 31; i++) p[offset + 2 * i] = (unsigned char)name[i];
    } else {
        strncpy((char *)p + offset, name, 31);
    }
}

static void record(const char *line)
{
    const char *name = getenv("WINMM_MIDI_OUT");
    FILE *f = name ? fopen(name, "a") : stderr;
    if (!f) return;
    fputs(line, f);
    if (f != stderr) fclose(f); else fflush(f);
}

int midiOutGetNumDevs(void) { return 1; }
int midiInGetNumDevs(void) { return 1; }

/* The caps structures are marshalled with 32 characters of label, 2 bytes each when the
 * runtime marshals them as Unicode; the size tells which. */
int midiOutGetDevCaps(int id, void *caps, int size)
{
    put_label(caps, size, 84, 8, "Stand-in MIDI Out");
    return id == 0 ? 0 : 2;
}

int midiInGetDevCaps(int id, void *caps, int size)
{
    put_label(caps, size, 76, 8, "Stand-in MIDI In");
    return id == 0 ? 0 : 2;
}

int midiOutOpen(int *handle, int id, int cb, int data, int flags)
{
    if (id != 0) return 2;
    *handle = 1;
    return 0;
}

void midiOutClose(int handle) { }

int midiOutShortMsg(int handle, int msg)
{
    char line[32];
    snprintf(line, sizeof line, "%06X\n", (unsigned)msg);
    record(line);
    return 0;
}

typedef struct {
    unsigned char *data;
    int length, recorded;
    intptr_t user;
    int flags;
    void *next;
    intptr_t reserved;
    int offset;
    intptr_t reserved3[8];
} MIDIHDR;

int midiOutPrepareHeader(int handle, MIDIHDR *hdr, int size) { hdr->flags |= 2; return 0; }
int midiOutUnprepareHeader(int handle, MIDIHDR *hdr, int size) { hdr->flags &= ~2; return 0; }

int midiOutLongMsg(int handle, MIDIHDR *hdr, int size)
{
    char *line = malloc(3 * hdr->length + 3);
    int n = sprintf(line, "L");
    for (int i = 0; i < hdr->length; i++) n += sprintf(line + n, " %02X", hdr->data[i]);
    sprintf(line + n, "\n");
    record(line);
    free(line);
    return 0;
}

int midiOutGetErrorText(int code, char *text, int length)
{
    if (text && length > 0) snprintf(text, length, "MIDI error %d", code);
    return 0;
}

int midiInOpen(int *handle, int id, midi_callback callback, int instance, int flags)
{
    if (id != 0) return 2;
    in_callback = callback;
    in_instance = instance;
    *handle = 1;
    return 0;
}

static void *feed(void *arg)
{
    const char *name = getenv("WINMM_MIDI_IN");
    FILE *f = name ? fopen(name, "r") : NULL;
    unsigned msg;
    struct timespec now;
    if (!f) return NULL;
    while (in_running && fscanf(f, "%x", &msg) == 1) {
        clock_gettime(CLOCK_MONOTONIC, &now);
        in_callback(1, MIM_DATA, in_instance, (int)msg,
                    (int)((now.tv_sec - in_start.tv_sec) * 1000 + (now.tv_nsec - in_start.tv_nsec) / 1000000));
    }
    fclose(f);
    return NULL;
}

int midiInStart(int handle)
{
    if (in_running || !in_callback) return 0;
    in_running = 1;
    clock_gettime(CLOCK_MONOTONIC, &in_start);
    return pthread_create(&in_thread, NULL, feed, NULL);
}

int midiInStop(int handle)
{
    if (!in_running) return 0;
    in_running = 0;
    pthread_join(in_thread, NULL);
    return 0;
}

int midiInClose(int handle) { midiInStop(handle); in_callback = NULL; return 0; }
