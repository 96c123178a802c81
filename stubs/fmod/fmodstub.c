/* Stands in for FMOD 3's fmod.dll: the ten FSOUND entry points that CSoundManager.vb declares,
 * under plain C names (App.config maps each stdcall alias to them). It behaves as a sound
 * device that plays nothing: Init succeeds, a stream opens only when its file exists, Play
 * hands out a channel number, and the master volume is kept. */
#include <stdio.h>
#include <string.h>

#define MAX_STREAMS 64
#define MAX_PATH_LEN 4096

typedef void (*EndCallback)(void *stream, void *buff, int len, int param);

static int g_initialized;
static int g_masterVolume = 255;
static int g_nextChannel = 1;

static struct {
    int open;
    int channel;
} g_streams[MAX_STREAMS];

/* Handles are slot + 1, so 0 means failure as in FMOD. */
static int valid_stream(int stream)
{
    return stream > 0 && stream <= MAX_STREAMS && g_streams[stream - 1].open;
}

unsigned char FSOUND_SetBufferSize(int lenms)
{
    (void)lenms;
    return 1;
}

unsigned char FSOUND_Init(int mixrate, int maxchannels, int flags)
{
    (void)mixrate; (void)maxchannels; (void)flags;
    g_initialized = 1;
    return 1;
}

int FSOUND_SetSFXMasterVolume(int volume)
{
    g_masterVolume = volume;
    return g_masterVolume;
}

long long FSOUND_Close(void)
{
    memset(g_streams, 0, sizeof g_streams);
    g_initialized = 0;
    return 0;
}

/* The caller passes Windows paths; backslashes become slashes before the file is looked for. */
int FSOUND_Stream_Open(const char *filename, int mode, int offset, int length)
{
    char path[MAX_PATH_LEN];
    FILE *f;
    size_t i;
    int s;
    (void)mode; (void)offset; (void)length;

    if (!g_initialized || filename == NULL || strlen(filename) >= sizeof path) return 0;
    for (i = 0; filename[i] != '\0'; i++) path[i] = (filename[i] == '\\') ? '/' : filename[i];
    path[i] = '\0';

    f = fopen(path, "rb");
    if (f == NULL) return 0;
    fclose(f);

    for (s = 0; s < MAX_STREAMS; s++) {
        if (!g_streams[s].open) {
            memset(&g_streams[s], 0, sizeof g_streams[s]);
            g_streams[s].open = 1;
            return s + 1;
        }
    }
    return 0;
}

unsigned char FSOUND_Stream_SetEndCallback(int stream, EndCallback callback, int userdata)
{
    (void)callback; (void)userdata;
    if (!valid_stream(stream)) return 0;
    return 1;
}

/* A channel of -1 asks for a free one. Nothing is played, so the end callback never fires. */
int FSOUND_Stream_Play(int channel, int stream)
{
    if (!valid_stream(stream)) return -1;
    if (channel < 0) channel = g_nextChannel++;
    g_streams[stream - 1].channel = channel;
    return channel;
}

unsigned char FSOUND_Stream_Stop(int stream)
{
    if (!valid_stream(stream)) return 0;
    g_streams[stream - 1].channel = 0;
    return 1;
}

unsigned char FSOUND_Stream_Close(int stream)
{
    if (!valid_stream(stream)) return 0;
    memset(&g_streams[stream - 1], 0, sizeof g_streams[stream - 1]);
    return 1;
}

unsigned char FSOUND_SetPaused(int channel, unsigned char paused)
{
    int s;
    (void)paused;
    for (s = 0; s < MAX_STREAMS; s++) {
        if (g_streams[s].open && g_streams[s].channel == channel && channel > 0) {
            return 1;
        }
    }
    return 0;
}
