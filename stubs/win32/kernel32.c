/* Stand-in for kernel32.dll on Linux/Mono: the entry points the managed code declares
 * (DllImport / Declare Lib "kernel32"), built as libkernel32.so beside the assemblies.
 * Parameter and result sizes follow the managed declarations (Integer is 32-bit).
 *
 * Process handles (ParseHelpers.ShellAndWait): OpenProcess opens a pidfd for the process
 * id that VB's Shell returned, WaitForSingleObject polls it until the process has ended
 * or the timeout has passed, CloseHandle closes it. */
#define _GNU_SOURCE
#include <errno.h>
#include <poll.h>
#include <sys/syscall.h>
#include <unistd.h>

#ifndef SYS_pidfd_open
#define SYS_pidfd_open 434
#endif

#define INFINITE      0xFFFFFFFFu
#define WAIT_OBJECT_0 0x00000000u
#define WAIT_TIMEOUT  0x00000102u
#define WAIT_FAILED   0xFFFFFFFFu

/* HANDLE OpenProcess(DWORD dwDesiredAccess, BOOL bInheritHandle, DWORD dwProcessId):
 * NULL when the process does not exist. */
int OpenProcess(unsigned int dwDesiredAccess, int bInheritHandle, unsigned int dwProcessId)
{
    (void)dwDesiredAccess;
    (void)bInheritHandle;
    int fd = (int)syscall(SYS_pidfd_open, (pid_t)dwProcessId, 0);
    return fd < 0 ? 0 : fd;
}

/* DWORD WaitForSingleObject(HANDLE hHandle, DWORD dwMilliseconds): a process handle is
 * signalled when the process has ended. */
unsigned int WaitForSingleObject(int hHandle, unsigned int dwMilliseconds)
{
    struct pollfd pfd = { .fd = hHandle, .events = POLLIN };
    int timeout = dwMilliseconds == INFINITE ? -1
                : dwMilliseconds > 0x7FFFFFFFu ? 0x7FFFFFFF : (int)dwMilliseconds;
    int n;
    if (hHandle <= 0)
        return WAIT_FAILED;
    do
        n = poll(&pfd, 1, timeout);
    while (n < 0 && errno == EINTR);
    if (n < 0 || (pfd.revents & POLLNVAL))
        return WAIT_FAILED;
    return n == 0 ? WAIT_TIMEOUT : WAIT_OBJECT_0;
}

/* BOOL CloseHandle(HANDLE hObject) */
int CloseHandle(int hObject)
{
    return hObject > 0 && close(hObject) == 0;
}
