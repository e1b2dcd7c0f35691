/*
 * Stand-in for the host device: the calls that the program makes into Windows CE's coredll.dll
 * and that MMCore makes into kernel32.dll, built as libcoredll.so for Mono (see the dllmaps in
 * the assemblies' config files). It is not the device: PlaySound logs what it would play.
 */
#include <errno.h>
#include <pthread.h>
#include <spawn.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/wait.h>
#include <time.h>
#include <unistd.h>
#include <X11/Xlib.h>
#include <X11/Xutil.h>

extern char **environ;

typedef struct {
    intptr_t hProcess, hThread;
    int32_t dwProcessId, dwThreadId;
} PROCESS_INFORMATION;

#define SND_MEMORY 0x4
#define SND_FILENAME 0x20000

/* A copy of a device path with its backslashes read as slashes. */
static char *unix_path(const char *path)
{
    char *copy = strdup(path), *p;
    for (p = copy; *p; p++)
        if (*p == '\\')
            *p = '/';
    return copy;
}

static uint32_t le32(const unsigned char *p) { return p[0] | p[1] << 8 | p[2] << 16 | (uint32_t)p[3] << 24; }
static uint16_t le16(const unsigned char *p) { return p[0] | p[1] << 8; }

/* Reads a RIFF/WAVE image; on success writes one line naming it and its format to the log. */
static int play_wave(const char *name, const unsigned char *wave, size_t size)
{
    const unsigned char *fmt = NULL, *data = NULL, *p;
    FILE *log;
    const char *logName = getenv("COREDLL_LOG");

    if (size < 12 || memcmp(wave, "RIFF", 4) || memcmp(wave + 8, "WAVE", 4))
        return 0;
    if (le32(wave + 4) + 8 < size)
        size = le32(wave + 4) + 8;
    for (p = wave + 12; p + 8 <= wave + size; p += 8 + ((le32(p + 4) + 1) & ~1u)) {
        if (!memcmp(p, "fmt ", 4) && le32(p + 4) >= 16 && p + 24 <= wave + size)
            fmt = p + 8;
        else if (!memcmp(p, "data", 4))
            data = p;
    }
    if (!fmt || !data)
        return 0;
    log = logName ? fopen(logName, "a") : stderr;
    if (!log)
        return 0;
    fprintf(log, "PlaySound %s: %u Hz, %u channels, %u bits, %u data bytes\n", name,
            le32(fmt + 4), le16(fmt + 2), le16(fmt + 14), le32(data + 4));
    if (log != stderr)
        fclose(log);
    return 1;
}

int PlaySound(const char *sound, void *hMod, int flags)
{
    char *path;
    FILE *file;
    unsigned char *wave = NULL;
    long size;
    int played = 0;

    (void)hMod;
    if (!sound)
        return 0;
    if (flags & SND_MEMORY)
        return play_wave("memory", (const unsigned char *)sound, 8 + le32((const unsigned char *)sound + 4));
    if (!(flags & SND_FILENAME))
        return 0;
    path = unix_path(sound);
    file = fopen(path, "rb");
    if (file && fseek(file, 0, SEEK_END) == 0 && (size = ftell(file)) > 0 && (wave = malloc(size))) {
        rewind(file);
        if (fread(wave, 1, size, file) == (size_t)size)
            played = play_wave(path, wave, size);
    }
    if (file)
        fclose(file);
    free(wave);
    free(path);
    return played;
}

static void *reap(void *pid)
{
    waitpid((pid_t)(intptr_t)pid, NULL, 0);
    return NULL;
}

/* Starts imageName with cmdLine split on spaces as its arguments, and does not wait for it. */
int CreateProcess(const char *imageName, const char *cmdLine, void *processAttributes,
                  void *threadAttributes, int inheritHandles, int creationFlags, void *environment,
                  void *currentDir, void *startupInfo, PROCESS_INFORMATION *pi)
{
    char *path = unix_path(imageName), *line = strdup(cmdLine ? cmdLine : ""), *argv[64], *arg;
    int argc = 1, failed;
    pid_t pid;
    pthread_t reaper;

    argv[0] = path;
    for (arg = strtok(line, " "); arg && argc < 63; arg = strtok(NULL, " "))
        argv[argc++] = arg;
    argv[argc] = NULL;
    failed = posix_spawn(&pid, path, NULL, NULL, argv, environ);
    free(line);
    free(path);
    if (failed)
        return 0;
    if (pthread_create(&reaper, NULL, reap, (void *)(intptr_t)pid) == 0)
        pthread_detach(reaper);
    if (pi)
        pi->hProcess = pi->dwProcessId = pid;
    return 1;
}

/* The first window below parent named windowName, of class className where it is not NULL. */
static Window find_window(Display *display, Window parent, const char *className, const char *windowName)
{
    Window root, up, *children, found = 0;
    unsigned int count, i;
    char *name;
    XClassHint hint;

    if (!XQueryTree(display, parent, &root, &up, &children, &count))
        return 0;
    for (i = 0; i < count && !found; i++) {
        if (XFetchName(display, children[i], &name)) {
            if (!strcmp(name, windowName))
                found = children[i];
            XFree(name);
        }
        if (found && className) {
            hint.res_name = hint.res_class = NULL;
            if (!XGetClassHint(display, children[i], &hint) || strcmp(hint.res_class, className))
                found = 0;
            XFree(hint.res_name);
            XFree(hint.res_class);
        }
        if (!found)
            found = find_window(display, children[i], className, windowName);
    }
    if (children)
        XFree(children);
    return found;
}

int FindWindowW(const char *className, const char *windowName)
{
    Display *display = XOpenDisplay(NULL);
    Window found;

    if (!display)
        return 0;
    found = windowName ? find_window(display, DefaultRootWindow(display), className, windowName) : 0;
    XCloseDisplay(display);
    return (int)found;
}

static int x_error;

static int note_x_error(Display *display, XErrorEvent *error)
{
    x_error = 1;
    return 0;
}

/* Raises the window and gives it the input focus; an unknown window only gives FALSE. */
int SetForegroundWindow(int hwnd)
{
    Display *display = XOpenDisplay(NULL);
    XWindowAttributes attributes;
    int (*previous)(Display *, XErrorEvent *);

    if (!display)
        return 0;
    XSync(display, False);
    previous = XSetErrorHandler(note_x_error);
    x_error = 0;
    if (XGetWindowAttributes(display, hwnd, &attributes)) {
        XRaiseWindow(display, hwnd);
        if (attributes.map_state == IsViewable)
            XSetInputFocus(display, hwnd, RevertToParent, CurrentTime);
        XSync(display, False);
    } else
        x_error = 1;
    XSetErrorHandler(previous);
    XCloseDisplay(display);
    return !x_error;
}

/* A SYSTEMTIME: year, month, day of week, day, hour, minute, second, milliseconds. */
enum { YEAR, MONTH, DAY_OF_WEEK, DAY, HOUR, MINUTE, SECOND, MILLISECONDS };

/* Days from 0000-03-01 to 1601-01-01 in the proleptic Gregorian calendar. */
#define DAYS_TO_1601 584694

/* Days from 1601-01-01 to the SYSTEMTIME's date, or -1 when one of its fields is out of range. */
static int64_t days_since_1601(const uint16_t *st)
{
    static const int month_days[] = {31, 28, 31, 30, 31, 30, 31, 31, 30, 31, 30, 31};
    int64_t year = st[YEAR], month = st[MONTH];
    int leap = year % 4 == 0 && (year % 100 != 0 || year % 400 == 0);

    if (year < 1601 || year > 30827 || month < 1 || month > 12 || st[DAY] < 1 ||
        st[DAY] > month_days[month - 1] + (month == 2 && leap) || st[HOUR] > 23 || st[MINUTE] > 59 ||
        st[SECOND] > 59 || st[MILLISECONDS] > 999)
        return -1;
    /* Count from March, so that the leap day ends the year. */
    if (month <= 2) {
        year--;
        month += 12;
    }
    return year * 365 + year / 4 - year / 100 + year / 400 + (153 * (month - 3) + 2) / 5 + st[DAY] - 1 -
           DAYS_TO_1601;
}

int SystemTimeToFileTime(const uint16_t *systemTime, int64_t *fileTime)
{
    int64_t days = days_since_1601(systemTime);

    if (days < 0)
        return 0;
    *fileTime = ((((days * 24 + systemTime[HOUR]) * 60 + systemTime[MINUTE]) * 60 + systemTime[SECOND]) * 1000 +
                 systemTime[MILLISECONDS]) * 10000;
    return 1;
}

int FileTimeToSystemTime(const int64_t *fileTime, uint16_t *systemTime)
{
    int64_t ms, days, era, dayOfEra, yearOfEra, dayOfYear, monthFromMarch;

    if (*fileTime < 0)
        return 0;
    ms = *fileTime / 10000 % 86400000;
    days = *fileTime / 10000 / 86400000;
    systemTime[DAY_OF_WEEK] = (days + 1) % 7; /* 1601-01-01 was a Monday */
    era = (days + DAYS_TO_1601) / 146097;
    dayOfEra = (days + DAYS_TO_1601) % 146097;
    yearOfEra = (dayOfEra - dayOfEra / 1460 + dayOfEra / 36524 - dayOfEra / 146096) / 365;
    dayOfYear = dayOfEra - (365 * yearOfEra + yearOfEra / 4 - yearOfEra / 100);
    monthFromMarch = (5 * dayOfYear + 2) / 153;
    systemTime[DAY] = dayOfYear - (153 * monthFromMarch + 2) / 5 + 1;
    systemTime[MONTH] = monthFromMarch < 10 ? monthFromMarch + 3 : monthFromMarch - 9;
    systemTime[YEAR] = era * 400 + yearOfEra + (systemTime[MONTH] <= 2);
    systemTime[HOUR] = ms / 3600000;
    systemTime[MINUTE] = ms / 60000 % 60;
    systemTime[SECOND] = ms / 1000 % 60;
    systemTime[MILLISECONDS] = ms % 1000;
    return 1;
}

/* Starts appName, with no arguments, at the local time that the SYSTEMTIME holds. */
int CeRunAppAtTime(const char *appName, const uint16_t *time)
{
    struct tm local = {0};
    struct timespec at = {0, 0};
    char *path;
    pid_t pid;

    if (!appName || !time || days_since_1601(time) < 0) {
        errno = 87; /* the device's ERROR_INVALID_PARAMETER, which Mono reads back as the last error */
        return 0;
    }
    local.tm_year = time[YEAR] - 1900;
    local.tm_mon = time[MONTH] - 1;
    local.tm_mday = time[DAY];
    local.tm_hour = time[HOUR];
    local.tm_min = time[MINUTE];
    local.tm_sec = time[SECOND];
    local.tm_isdst = -1;
    at.tv_sec = mktime(&local);
    path = unix_path(appName);
    /* The child leaves at once; its own child, detached from the caller, waits for the time. */
    pid = fork();
    if (pid == 0) {
        if (fork() == 0) {
            setsid();
            while (clock_nanosleep(CLOCK_REALTIME, TIMER_ABSTIME, &at, NULL) == EINTR)
                ;
            execl(path, path, (char *)NULL);
        }
        _exit(0);
    }
    free(path);
    if (pid > 0)
        waitpid(pid, NULL, 0);
    return pid > 0;
}
