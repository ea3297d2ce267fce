/*
 * Stand-in for the Windows DLLs that the program calls (kernel32, user32 and shell32), which do not
 * exist on Linux. The README's build command compiles this one file with gcc into the program's
 * output folder as libkernel32.so, libuser32.so and libshell32.so, which Mono loads for
 * `Lib "kernel32"`, `Lib "user32"` and `Lib "shell32.dll"`. Only the functions that the program
 * calls, each doing the real work on Linux: a priority class or thread priority is a nice value,
 * and ShellExecuteA starts the file as a process.
 */
#define _GNU_SOURCE
#include <dirent.h>
#include <errno.h>
#include <libgen.h>
#include <signal.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/resource.h>
#include <sys/stat.h>
#include <sys/syscall.h>
#include <sys/wait.h>
#include <unistd.h>

/* A process handle is the process id; the calling thread's pseudo-handle is -2, as on Windows. */
#define CURRENT_THREAD (-2)

typedef struct { int win; int nice; } level;

static const level classes[] = {
    {0x40, 19},    /* IDLE_PRIORITY_CLASS */
    {0x4000, 10},  /* BELOW_NORMAL_PRIORITY_CLASS */
    {0x20, 0},     /* NORMAL_PRIORITY_CLASS */
    {0x8000, -5},  /* ABOVE_NORMAL_PRIORITY_CLASS */
    {0x80, -10},   /* HIGH_PRIORITY_CLASS */
    {0x100, -20},  /* REALTIME_PRIORITY_CLASS */
}, threads[] = {
    {-15, 19},     /* THREAD_PRIORITY_IDLE */
    {-2, 10},      /* THREAD_PRIORITY_LOWEST */
    {-1, 5},       /* THREAD_PRIORITY_BELOW_NORMAL */
    {0, 0},        /* THREAD_PRIORITY_NORMAL */
    {1, -5},       /* THREAD_PRIORITY_ABOVE_NORMAL */
    {2, -10},      /* THREAD_PRIORITY_HIGHEST */
    {15, -20},     /* THREAD_PRIORITY_TIME_CRITICAL */
};
#define COUNT(table) ((int)(sizeof(table) / sizeof(table[0])))

/* The nice value of a Windows value, or 99 when the table lacks it. */
static int to_nice(const level *table, int count, int win) {
    for (int i = 0; i < count; i++)
        if (table[i].win == win) return table[i].nice;
    return 99;
}

/* The Windows value whose nice value lies nearest to nice; the table runs from least to most. */
static int from_nice(const level *table, int count, int nice) {
    int i = 0;
    while (i < count - 1 && nice <= (table[i].nice + table[i + 1].nice) / 2) i++;
    return table[i].win;
}

int GetCurrentProcessId(void) { return getpid(); }

/* Window handles under Mono belong to the process that made them: the calling one. */
int GetWindowThreadProcessId(int hWnd, int *processId) {
    if (processId) *processId = getpid();
    return (int)syscall(SYS_gettid);
}

/* The handle is the process id, or 0 when there is no such process. */
int OpenProcess(int access, int inherit, int processId) {
    return processId > 0 && (kill(processId, 0) == 0 || errno == EPERM) ? processId : 0;
}

int CloseHandle(int handle) { return handle != 0; }

int GetPriorityClass(int process) {
    if (process == 0) return 0;
    errno = 0;
    int nice = getpriority(PRIO_PROCESS, process);
    return errno ? 0 : from_nice(classes, COUNT(classes), nice);
}

/* Sets the nice value of every thread of the process; 1 on success, 0 on failure. */
int SetPriorityClass(int process, int priorityClass) {
    int nice = to_nice(classes, COUNT(classes), priorityClass);
    char path[64];
    if (process == 0 || nice == 99) return 0;
    snprintf(path, sizeof path, "/proc/%d/task", process);
    DIR *tasks = opendir(path);
    if (!tasks) return 0;
    int ok = 1;
    for (struct dirent *task; (task = readdir(tasks));)
        if (task->d_name[0] != '.' && setpriority(PRIO_PROCESS, atoi(task->d_name), nice) != 0) ok = 0;
    closedir(tasks);
    return ok;
}

int GetCurrentThread(void) { return CURRENT_THREAD; }

int GetThreadPriority(int thread) {
    errno = 0;
    int nice = getpriority(PRIO_PROCESS, (id_t)syscall(SYS_gettid));
    return thread != CURRENT_THREAD || errno ? 0x7fffffff : from_nice(threads, COUNT(threads), nice);
}

int SetThreadPriority(int thread, int priority) {
    int nice = to_nice(threads, COUNT(threads), priority);
    if (thread != CURRENT_THREAD || nice == 99) return 0;
    return setpriority(PRIO_PROCESS, (id_t)syscall(SYS_gettid), nice) == 0;
}

/*
 * Starts the file as a process, with parameters as one argument and in the directory given, and
 * returns a value above 32; or 2 when the file is missing, 3 when its folder is, and 31 (no
 * association) when the file cannot be run.
 */
int ShellExecuteA(int hWnd, const char *operation, const char *file, const char *parameters,
                  const char *directory, int showCmd) {
    struct stat st;
    if (stat(file, &st) != 0) {
        char *copy = strdup(file);
        int folderExists = stat(dirname(copy), &st) == 0;
        free(copy);
        return folderExists ? 2 : 3;
    }
    if (!S_ISREG(st.st_mode) || access(file, X_OK) != 0) return 31;
    pid_t child = fork();
    if (child < 0) return 0;
    if (child == 0) {
        /* The grandchild runs the file, so the caller is left no process to wait for. */
        if (fork() == 0) {
            if (directory && *directory && chdir(directory) != 0) _exit(127);
            if (parameters && *parameters)
                execl(file, file, parameters, (char *)NULL);
            else
                execl(file, file, (char *)NULL);
            _exit(127);
        }
        _exit(0);
    }
    waitpid(child, NULL, 0);
    return 42;
}
