/* Stand-in for the Windows CE device's coredll.dll: the four functions that modMain declares,
 * done with POSIX calls so that StartProcess really starts programs here. A process handle is
 * the started process's id. Built as libcoredll.so and libCoreDll.so by coredll.targets. */
#include <errno.h>
#include <spawn.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <sys/wait.h>
#include <time.h>

#define WAIT_OBJECT_0 0
#define WAIT_TIMEOUT 0x102
#define WAIT_FAILED -1
#define MAX_STARTED 256

typedef struct {
    intptr_t hProcess;
    intptr_t hThread;
    int32_t dwProcessId;
    int32_t dwThreadId;
} PROCESS_INFORMATION;

extern char **environ;

static int last_error;
static pid_t started[MAX_STARTED];
static int ended[MAX_STARTED];
static int started_count;

int CreateProcess(const char *imageName, const char *cmdLine, void *processAttributes,
                  void *threadAttributes, int inheritHandles, int creationFlags, void *environment,
                  void *currentDir, void *startupInfo, PROCESS_INFORMATION *pi)
{
    char *words = strdup(cmdLine ? cmdLine : "");
    char **argv = calloc(strlen(words) / 2 + 2, sizeof(char *));
    int argc = 0;
    argv[argc++] = (char *)imageName;
    for (char *word = strtok(words, " \t"); word; word = strtok(NULL, " \t"))
        argv[argc++] = word;

    pid_t pid;
    int error = posix_spawnp(&pid, imageName, NULL, NULL, argv, environ);
    free(argv);
    free(words);
    if (error) {
        last_error = error;
        return 0;
    }
    int slot = started_count++ % MAX_STARTED;
    started[slot] = pid;
    ended[slot] = 0;
    pi->hProcess = pid;
    pi->hThread = pid;
    pi->dwProcessId = pid;
    pi->dwThreadId = pid;
    return 1;
}

int CloseHandle(intptr_t handle)
{
    return 1;
}

int WaitForSingleObject(intptr_t handle, int ms)
{
    int count = started_count < MAX_STARTED ? started_count : MAX_STARTED;
    int slot = 0;
    while (slot < count && started[slot] != handle)
        slot++;
    if (slot == count)
        return WAIT_FAILED;

    struct timespec pause = {0, 10 * 1000 * 1000};
    for (long waited = 0; !ended[slot]; waited += 10) {
        pid_t done = waitpid((pid_t)handle, NULL, WNOHANG);
        if (done == (pid_t)handle || (done < 0 && errno == ECHILD))
            ended[slot] = 1;
        else if (ms != -1 && waited >= (unsigned int)ms)
            return WAIT_TIMEOUT;
        else
            nanosleep(&pause, NULL);
    }
    return WAIT_OBJECT_0;
}

int GetLastError(void)
{
    return last_error;
}
