/*
 * Stand-in for Windows user32.dll: the functions BackRigKeepRunningService declares with
 * DllImport("user32.dll"). Mono on Linux loads it as libuser32.dll.so from beside BackRig.exe
 * or from LD_LIBRARY_PATH.
 *
 * Build: gcc -shared -fPIC -o libuser32.dll.so user32.c
 *
 * RegisterWindowMessage keeps its names in one file for the whole machine (USER32_MESSAGES_FILE,
 * default /tmp/user32-window-messages), one name per line, so every process gets the same id
 * for the same name (compared without case, as Windows does). Ids run from 0xC000 up.
 * There are no foreign windows here: EnumWindows enumerates none, and the calls that take a
 * window handle fail as they do on Windows for a handle that names no window.
 */
#include <errno.h>
#include <fcntl.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/file.h>
#include <unistd.h>

#define FIRST_MESSAGE_ID 0xC000u
#define LAST_MESSAGE_ID 0xFFFFu
#define ERROR_NOT_ENOUGH_MEMORY 8
#define ERROR_INVALID_PARAMETER 87
#define ERROR_INVALID_WINDOW_HANDLE 1400

typedef int (*WNDENUMPROC)(void *hWnd, intptr_t lParam);

static const char *messages_file(void)
{
    const char *path = getenv("USER32_MESSAGES_FILE");
    return (path != NULL && path[0] != '\0') ? path : "/tmp/user32-window-messages";
}

/* Mono passes the string as UTF-8 (the declaration has no CharSet.Unicode). With SetLastError,
   Mono keeps errno as the last error, so failures set errno to the Windows error code. */
unsigned int RegisterWindowMessage(const char *lpString)
{
    if (lpString == NULL || lpString[0] == '\0' || strchr(lpString, '\n') != NULL) {
        errno = ERROR_INVALID_PARAMETER;
        return 0;
    }

    int fd = open(messages_file(), O_RDWR | O_CREAT, 0666);
    if (fd < 0) return 0;
    if (flock(fd, LOCK_EX) != 0) {
        close(fd);
        return 0;
    }

    FILE *file = fdopen(fd, "r+");
    if (file == NULL) {
        close(fd);
        return 0;
    }

    unsigned int id = FIRST_MESSAGE_ID;
    unsigned int found = 0;
    char *line = NULL;
    size_t capacity = 0;
    ssize_t length;
    while ((length = getline(&line, &capacity, file)) > 0) {
        if (line[length - 1] == '\n') line[length - 1] = '\0';
        if (strcasecmp(line, lpString) == 0) {
            found = id;
            break;
        }
        id++;
    }
    free(line);

    if (found == 0) {
        if (id > LAST_MESSAGE_ID) {
            errno = ERROR_NOT_ENOUGH_MEMORY;
        } else {
            fseek(file, 0, SEEK_END);
            if (fprintf(file, "%s\n", lpString) > 0 && fflush(file) == 0) found = id;
        }
    }

    fclose(file); /* closing the descriptor also releases the lock */
    return found;
}

intptr_t SendMessageTimeout(void *hWnd, unsigned int msg, uintptr_t wParam, intptr_t lParam,
                            unsigned int fuFlags, unsigned int uTimeout, uintptr_t *lpdwResult)
{
    (void)hWnd; (void)msg; (void)wParam; (void)lParam; (void)fuFlags; (void)uTimeout;
    if (lpdwResult != NULL) *lpdwResult = 0;
    errno = ERROR_INVALID_WINDOW_HANDLE;
    return 0;
}

int EnumWindows(WNDENUMPROC lpEnumFunc, intptr_t lParam)
{
    (void)lpEnumFunc; (void)lParam;
    return 1;
}

unsigned int GetWindowThreadProcessId(void *hWnd, unsigned int *lpdwProcessId)
{
    (void)hWnd;
    if (lpdwProcessId != NULL) *lpdwProcessId = 0;
    return 0;
}

int ShowWindowAsync(void *hWnd, int nCmdShow)
{
    (void)hWnd; (void)nCmdShow;
    return 0;
}

int SetForegroundWindow(void *hWnd)
{
    (void)hWnd;
    return 0;
}
