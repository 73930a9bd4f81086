/* Stand-in for the Windows named-pipe calls of kernel32.dll (CreateNamedPipe, ConnectNamedPipe, CreateFile on
   \\.\pipe\NAME, TransactNamedPipe, ReadFile, WriteFile, ...), for Mono: a program's .config maps kernel32 to this
   library (<dllmap dll="kernel32" target="libkernel32pipes.so" />). A pipe NAME is a Unix SOCK_SEQPACKET socket in
   the abstract namespace "win32-pipe:<NAMED_PIPE_SCOPE>:NAME" (NAMED_PIPE_SCOPE from the environment, empty by
   default), so message boundaries stay as in message-mode pipes; a message longer than the reader's buffer comes
   back in parts with ERROR_MORE_DATA. Also here: the few other calls the pipe code makes (security descriptor from
   SDDL, performance counter, tick count, OpenProcess, the console's session id), GetDiskFreeSpaceEx, MiniDumpWriteDump of dbghelp.dll (writes the process's
   /proc status and memory map) and VerifyPeer of the product's VerifyPeer.dll (trusts a peer process of the same
   user). Errors are reported like the real calls: a failure result and the Win32 error in errno, which Mono hands
   to Marshal.GetLastWin32Error. Handles are small integers. */
#define _GNU_SOURCE
#include <errno.h>
#include <pthread.h>
#include <stddef.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <signal.h>
#include <sys/socket.h>
#include <sys/stat.h>
#include <sys/statvfs.h>
#include <sys/un.h>
#include <time.h>
#include <unistd.h>

#define ERROR_FILE_NOT_FOUND 2
#define ERROR_PATH_NOT_FOUND 3
#define ERROR_ACCESS_DENIED 5
#define ERROR_INVALID_HANDLE 6
#define ERROR_INVALID_PARAMETER 87
#define ERROR_BROKEN_PIPE 109
#define ERROR_PIPE_BUSY 231
#define ERROR_NO_DATA 232
#define ERROR_MORE_DATA 234
#define ERROR_PIPE_NOT_CONNECTED 233

#define PIPE_SERVER_END 1
#define PIPE_TYPE_MESSAGE 4
#define MAX_HANDLES 1024
#define HANDLE_BASE 16

enum { H_FREE, H_SERVER, H_CLIENT, H_PROCESS };

struct listener { char name[200]; int fd; int refs; };
struct handle { int kind; int listener; int fd; pid_t pid; char *pending; size_t pending_len, pending_off; };

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static struct listener listeners[64];
static struct handle handles[MAX_HANDLES];

static char *utf8(const uint16_t *s)
{
    size_t n = 0;
    while (s[n]) n++;
    char *out = malloc(n * 3 + 1), *p = out;
    for (size_t i = 0; i < n; i++) {
        uint16_t c = s[i];
        if (c < 0x80) *p++ = (char)c;
        else if (c < 0x800) { *p++ = (char)(0xC0 | (c >> 6)); *p++ = (char)(0x80 | (c & 0x3F)); }
        else { *p++ = (char)(0xE0 | (c >> 12)); *p++ = (char)(0x80 | ((c >> 6) & 0x3F)); *p++ = (char)(0x80 | (c & 0x3F)); }
    }
    *p = 0;
    return out;
}

/* \\.\pipe\NAME -> NAME, or NULL for any other path */
static const char *pipe_name(const char *path)
{
    static const char prefix[] = "\\\\.\\pipe\\";
    if (!path || strncasecmp(path, prefix, sizeof prefix - 1) != 0 || !path[sizeof prefix - 1]) return NULL;
    return path + sizeof prefix - 1;
}

static socklen_t pipe_address(const char *name, struct sockaddr_un *addr)
{
    const char *scope = getenv("NAMED_PIPE_SCOPE");
    memset(addr, 0, sizeof *addr);
    addr->sun_family = AF_UNIX;
    int n = snprintf(addr->sun_path + 1, sizeof addr->sun_path - 1, "win32-pipe:%s:%s", scope ? scope : "", name);
    if (n > (int)sizeof addr->sun_path - 2) n = sizeof addr->sun_path - 2;
    return (socklen_t)(offsetof(struct sockaddr_un, sun_path) + 1 + n);
}

static int new_handle(int kind, int listener, int fd, pid_t pid)
{
    pthread_mutex_lock(&lock);
    for (int i = 0; i < MAX_HANDLES; i++)
        if (handles[i].kind == H_FREE) {
            handles[i] = (struct handle){ kind, listener, fd, pid, NULL, 0, 0 };
            pthread_mutex_unlock(&lock);
            return i + HANDLE_BASE;
        }
    pthread_mutex_unlock(&lock);
    return -1;
}

static struct handle *get(intptr_t h, int kind)
{
    intptr_t i = h - HANDLE_BASE;
    if (i < 0 || i >= MAX_HANDLES || handles[i].kind == H_FREE || (kind && handles[i].kind != kind)) return NULL;
    return &handles[i];
}

static void release_listener(int l)
{
    pthread_mutex_lock(&lock);
    if (--listeners[l].refs == 0) { close(listeners[l].fd); listeners[l].fd = -1; listeners[l].name[0] = 0; }
    pthread_mutex_unlock(&lock);
}

int CreateNamedPipeA(const char *lpName, uint32_t dwOpenMode, uint32_t dwPipeMode, uint32_t nMaxInstances,
                     uint32_t nOutBufferSize, uint32_t nInBufferSize, uint32_t nDefaultTimeOut, void *lpSecurityAttributes)
{
    (void)dwOpenMode; (void)dwPipeMode; (void)nMaxInstances; (void)nOutBufferSize; (void)nInBufferSize;
    (void)nDefaultTimeOut; (void)lpSecurityAttributes;
    const char *name = pipe_name(lpName);
    if (!name) { errno = ERROR_INVALID_PARAMETER; return -1; }
    pthread_mutex_lock(&lock);
    int l = -1, free_slot = -1;
    for (int i = 0; i < 64 && l < 0; i++) {
        if (listeners[i].refs > 0 && strcmp(listeners[i].name, name) == 0) l = i;
        else if (listeners[i].refs == 0 && free_slot < 0) free_slot = i;
    }
    if (l < 0) {
        /* first instance of this name in this process: bind the name (another process holding it is refused) */
        struct sockaddr_un addr;
        socklen_t len = pipe_address(name, &addr);
        int fd = socket(AF_UNIX, SOCK_SEQPACKET | SOCK_CLOEXEC, 0);
        if (free_slot < 0 || fd < 0 || bind(fd, (struct sockaddr *)&addr, len) != 0 || listen(fd, 64) != 0) {
            if (fd >= 0) close(fd);
            pthread_mutex_unlock(&lock);
            errno = ERROR_ACCESS_DENIED;
            return -1;
        }
        l = free_slot;
        snprintf(listeners[l].name, sizeof listeners[l].name, "%s", name);
        listeners[l].fd = fd;
    }
    listeners[l].refs++;
    pthread_mutex_unlock(&lock);
    int h = new_handle(H_SERVER, l, -1, 0);
    if (h < 0) { release_listener(l); errno = ERROR_ACCESS_DENIED; }
    return h;
}

/* waits until a client opens the pipe */
int ConnectNamedPipe(int hNamedPipe, void *lpOverlapped)
{
    (void)lpOverlapped;
    struct handle *h = get(hNamedPipe, H_SERVER);
    if (!h) { errno = ERROR_INVALID_HANDLE; return 0; }
    int fd = accept4(listeners[h->listener].fd, NULL, NULL, SOCK_CLOEXEC);
    if (fd < 0) { errno = ERROR_BROKEN_PIPE; return 0; }
    h->fd = fd;
    return 1;
}

int DisconnectNamedPipe(int hNamedPipe)
{
    struct handle *h = get(hNamedPipe, H_SERVER);
    if (!h) { errno = ERROR_INVALID_HANDLE; return 0; }
    if (h->fd < 0) { errno = ERROR_PIPE_NOT_CONNECTED; return 0; }
    close(h->fd);
    h->fd = -1;
    return 1;
}

/* the peer keeps what was written even after this end closes, so there is nothing to wait for */
int FlushFileBuffers(int hFile)
{
    if (!get(hFile, 0)) { errno = ERROR_INVALID_HANDLE; return 0; }
    return 1;
}

static int open_pipe(const char *path)
{
    const char *name = pipe_name(path);
    if (!name) { errno = ERROR_FILE_NOT_FOUND; return -1; }
    struct sockaddr_un addr;
    socklen_t len = pipe_address(name, &addr);
    int fd = socket(AF_UNIX, SOCK_SEQPACKET | SOCK_CLOEXEC, 0);
    if (fd < 0) { errno = ERROR_ACCESS_DENIED; return -1; }
    if (connect(fd, (struct sockaddr *)&addr, len) != 0) {
        int e = errno;
        close(fd);
        errno = (e == EAGAIN) ? ERROR_PIPE_BUSY : ERROR_FILE_NOT_FOUND;
        return -1;
    }
    int h = new_handle(H_CLIENT, -1, fd, 0);
    if (h < 0) { close(fd); errno = ERROR_PIPE_BUSY; }
    return h;
}

int CreateFileW(const uint16_t *lpFileName, uint32_t a, uint32_t s, void *sa, uint32_t d, uint32_t f, void *t)
{
    (void)a; (void)s; (void)sa; (void)d; (void)f; (void)t;
    char *path = utf8(lpFileName);
    int h = open_pipe(path);
    int e = errno;
    free(path);
    errno = e;
    return h;
}

int CreateFileA(const char *lpFileName, uint32_t a, uint32_t s, void *sa, uint32_t d, uint32_t f, void *t)
{
    (void)a; (void)s; (void)sa; (void)d; (void)f; (void)t;
    return open_pipe(lpFileName);
}

/* CharSet.Auto: the path starts with a backslash, so a zero second byte means UTF-16 */
int CreateFile(const char *lpFileName, uint32_t a, uint32_t s, void *sa, uint32_t d, uint32_t f, void *t)
{
    if (lpFileName && lpFileName[0] && !lpFileName[1]) return CreateFileW((const uint16_t *)lpFileName, a, s, sa, d, f, t);
    return CreateFileA(lpFileName, a, s, sa, d, f, t);
}

int WaitNamedPipeA(const char *lpNamedPipeName, uint32_t nTimeOut)
{
    (void)lpNamedPipeName;
    usleep((nTimeOut < 100 ? nTimeOut : 100) * 1000);
    return 1;
}

int SetNamedPipeHandleState(int hNamedPipe, uint32_t *lpMode, void *lpMaxCollectionCount, void *lpCollectDataTimeout)
{
    (void)lpMode; (void)lpMaxCollectionCount; (void)lpCollectDataTimeout;
    if (!get(hNamedPipe, 0)) { errno = ERROR_INVALID_HANDLE; return 0; }
    return 1;
}

/* one message into buf; the part beyond nSize stays for the next read (ERROR_MORE_DATA) */
static int read_message(struct handle *h, uint8_t *buf, uint32_t nSize, int32_t *lpRead)
{
    if (lpRead) *lpRead = 0;
    if (!h->pending) {
        if (h->fd < 0) { errno = ERROR_PIPE_NOT_CONNECTED; return 0; }
        ssize_t len = recv(h->fd, NULL, 0, MSG_PEEK | MSG_TRUNC);
        if (len <= 0) { if (len == 0) recv(h->fd, NULL, 0, 0); errno = ERROR_BROKEN_PIPE; return 0; }
        h->pending = malloc((size_t)len);
        h->pending_len = (size_t)recv(h->fd, h->pending, (size_t)len, 0);
        h->pending_off = 0;
    }
    size_t left = h->pending_len - h->pending_off, n = left < nSize ? left : nSize;
    memcpy(buf, h->pending + h->pending_off, n);
    h->pending_off += n;
    if (lpRead) *lpRead = (int32_t)n;
    if (h->pending_off < h->pending_len) { errno = ERROR_MORE_DATA; return 0; }
    free(h->pending);
    h->pending = NULL;
    return 1;
}

static int write_message(struct handle *h, const uint8_t *buf, uint32_t n, int32_t *lpWritten)
{
    if (lpWritten) *lpWritten = 0;
    if (h->fd < 0) { errno = ERROR_PIPE_NOT_CONNECTED; return 0; }
    if (send(h->fd, buf, n, MSG_NOSIGNAL) != (ssize_t)n) { errno = ERROR_NO_DATA; return 0; }
    if (lpWritten) *lpWritten = (int32_t)n;
    return 1;
}

int ReadFile(int hFile, uint8_t *lpBuffer, uint32_t nNumberOfBytesToRead, int32_t *lpNumberOfBytesRead, void *lpOverlapped)
{
    (void)lpOverlapped;
    struct handle *h = get(hFile, 0);
    if (!h || h->kind == H_PROCESS) { errno = ERROR_INVALID_HANDLE; return 0; }
    return read_message(h, lpBuffer, nNumberOfBytesToRead, lpNumberOfBytesRead);
}

int WriteFile(int hFile, const uint8_t *lpBuffer, uint32_t nNumberOfBytesToWrite, int32_t *lpNumberOfBytesWritten, void *lpOverlapped)
{
    (void)lpOverlapped;
    struct handle *h = get(hFile, 0);
    if (!h || h->kind == H_PROCESS) { errno = ERROR_INVALID_HANDLE; return 0; }
    return write_message(h, lpBuffer, nNumberOfBytesToWrite, lpNumberOfBytesWritten);
}

int TransactNamedPipe(int hNamedPipe, const uint8_t *lpInBuffer, uint32_t nInBufferSize, uint8_t *lpOutBuffer,
                      uint32_t nOutBufferSize, int32_t *lpBytesRead, void *lpOverlapped)
{
    (void)lpOverlapped;
    struct handle *h = get(hNamedPipe, 0);
    if (!h || h->kind == H_PROCESS) { errno = ERROR_INVALID_HANDLE; return 0; }
    if (lpBytesRead) *lpBytesRead = 0;
    if (!write_message(h, lpInBuffer, nInBufferSize, NULL)) return 0;
    return read_message(h, lpOutBuffer, nOutBufferSize, lpBytesRead);
}

int CloseHandle(intptr_t hObject)
{
    struct handle *h = get(hObject, 0);
    if (!h) { errno = ERROR_INVALID_HANDLE; return 0; }
    if (h->fd >= 0) close(h->fd);
    free(h->pending);
    int kind = h->kind, l = h->listener;
    pthread_mutex_lock(&lock);
    h->kind = H_FREE;
    pthread_mutex_unlock(&lock);
    if (kind == H_SERVER) release_listener(l);
    return 1;
}

int GetNamedPipeInfo(intptr_t hNamedPipe, uint32_t *lpFlags, uint32_t *lpOutBufferSize, uint32_t *lpInBufferSize, uint32_t *lpMaxInstances)
{
    struct handle *h = get(hNamedPipe, 0);
    if (!h || h->kind == H_PROCESS) { errno = ERROR_INVALID_HANDLE; return 0; }
    if (lpFlags) *lpFlags = PIPE_TYPE_MESSAGE | (h->kind == H_SERVER ? PIPE_SERVER_END : 0);
    if (lpOutBufferSize) *lpOutBufferSize = 65536;
    if (lpInBufferSize) *lpInBufferSize = 65536;
    if (lpMaxInstances) *lpMaxInstances = 255;
    return 1;
}

static int peer_pid(intptr_t hPipe, int kind, uint32_t *pid)
{
    struct handle *h = get(hPipe, kind);
    struct ucred cred;
    socklen_t len = sizeof cred;
    if (!h || h->fd < 0 || getsockopt(h->fd, SOL_SOCKET, SO_PEERCRED, &cred, &len) != 0) { errno = ERROR_INVALID_HANDLE; return 0; }
    *pid = (uint32_t)cred.pid;
    return 1;
}

int GetNamedPipeClientProcessId(intptr_t Pipe, uint32_t *ClientProcessId) { return peer_pid(Pipe, H_SERVER, ClientProcessId); }
int GetNamedPipeServerProcessId(intptr_t Pipe, uint32_t *ServerProcessId) { return peer_pid(Pipe, H_CLIENT, ServerProcessId); }

/* VerifyPeer.dll: 0 trusted (the peer runs as this user), 1 not trusted, 2 access denied (no such process) */
uint32_t VerifyPeer(uint32_t dwPid)
{
    char path[64];
    struct stat st;
    snprintf(path, sizeof path, "/proc/%u", dwPid);
    if (stat(path, &st) != 0) return 2;
    return st.st_uid == getuid() ? 0 : 1;
}

/* advapi32: the "descriptor" is a copy of the SDDL text (pipes here carry no access list); freed with LocalFree/FreeHGlobal */
int ConvertStringSecurityDescriptorToSecurityDescriptorA(const char *sddl, uint32_t revision, void **sd, uint32_t *size)
{
    if (!sddl || !sd || revision != 1) { errno = ERROR_INVALID_PARAMETER; return 0; }
    *sd = strdup(sddl);
    if (size) *size = (uint32_t)strlen(sddl) + 1;
    return 1;
}

int ConvertStringSecurityDescriptorToSecurityDescriptorW(const uint16_t *sddl, uint32_t revision, void **sd, uint32_t *size)
{
    if (!sddl) { errno = ERROR_INVALID_PARAMETER; return 0; }
    char *s = utf8(sddl);
    int r = ConvertStringSecurityDescriptorToSecurityDescriptorA(s, revision, sd, size);
    free(s);
    return r;
}

int ConvertStringSecurityDescriptorToSecurityDescriptor(const char *sddl, uint32_t revision, void **sd, uint32_t *size)
{
    if (sddl && sddl[0] && !sddl[1]) return ConvertStringSecurityDescriptorToSecurityDescriptorW((const uint16_t *)sddl, revision, sd, size);
    return ConvertStringSecurityDescriptorToSecurityDescriptorA(sddl, revision, sd, size);
}

int QueryPerformanceFrequency(uint64_t *f) { *f = 1000000000ULL; return 1; }

int QueryPerformanceCounter(uint64_t *c)
{
    struct timespec ts;
    clock_gettime(CLOCK_MONOTONIC, &ts);
    *c = (uint64_t)ts.tv_sec * 1000000000ULL + (uint64_t)ts.tv_nsec;
    return 1;
}

uint64_t GetTickCount64(void)
{
    struct timespec ts;
    clock_gettime(CLOCK_MONOTONIC, &ts);
    return (uint64_t)ts.tv_sec * 1000ULL + (uint64_t)ts.tv_nsec / 1000000ULL;
}

/* Mono puts every process in session 0 (Process.SessionId), the session of this machine's console too. */
uint32_t WTSGetActiveConsoleSessionId(void) { return 0; }

intptr_t OpenProcess(uint32_t dwDesiredAccess, int bInheritHandle, uint32_t dwProcessId)
{
    (void)dwDesiredAccess; (void)bInheritHandle;
    if (kill((pid_t)dwProcessId, 0) != 0 && errno != EPERM) { errno = ERROR_INVALID_PARAMETER; return 0; }
    int h = new_handle(H_PROCESS, -1, -1, (pid_t)dwProcessId);
    if (h < 0) { errno = ERROR_ACCESS_DENIED; return 0; }
    return h;
}

static int copy_proc_file(pid_t pid, const char *what, FILE *out)
{
    char path[64], buf[8192];
    snprintf(path, sizeof path, "/proc/%d/%s", (int)pid, what);
    FILE *in = fopen(path, "rb");
    if (!in) return 0;
    fprintf(out, "== %s\n", what);
    size_t r;
    while ((r = fread(buf, 1, sizeof buf, in)) > 0) fwrite(buf, 1, r, out);
    fclose(in);
    return 1;
}

/* dbghelp.dll: instead of a minidump, the process's /proc status and memory map are written to hFile (a file descriptor) */
int MiniDumpWriteDump(intptr_t hProcess, uint32_t ProcessId, intptr_t hFile, uint32_t DumpType, void *e, void *u, void *c)
{
    (void)DumpType; (void)e; (void)u; (void)c;
    struct handle *h = get(hProcess, H_PROCESS);
    if (!h || h->pid != (pid_t)ProcessId) { errno = ERROR_INVALID_HANDLE; return 0; }
    int fd = dup((int)hFile);
    FILE *out = fd >= 0 ? fdopen(fd, "wb") : NULL;
    if (!out) { if (fd >= 0) close(fd); errno = ERROR_INVALID_HANDLE; return 0; }
    fprintf(out, "Process %u dump\n", ProcessId);
    int ok = copy_proc_file(h->pid, "status", out) && copy_proc_file(h->pid, "maps", out);
    fclose(out);
    if (!ok) { errno = ERROR_ACCESS_DENIED; return 0; }
    return 1;
}

/* GetDiskFreeSpaceEx (DorsaTra's DriveSpace, which passes the first two characters of a path as the "drive"): the
   figures of the file system that holds the nearest existing folder on the path; NULL or "" is the current folder */
int GetDiskFreeSpaceEx(const char *lpDirectoryName, uint64_t *lpFreeBytesAvailable, uint64_t *lpTotalNumberOfBytes,
                       uint64_t *lpTotalNumberOfFreeBytes)
{
    char path[4096];
    snprintf(path, sizeof path, "%s", lpDirectoryName && lpDirectoryName[0] ? lpDirectoryName : ".");
    struct statvfs fs;
    while (statvfs(path, &fs) != 0) {
        char *slash = strrchr(path, '/');
        if (errno != ENOENT || !slash) { errno = ERROR_PATH_NOT_FOUND; return 0; }
        slash[slash == path] = 0;
    }
    if (lpFreeBytesAvailable) *lpFreeBytesAvailable = (uint64_t)fs.f_bavail * fs.f_frsize;
    if (lpTotalNumberOfBytes) *lpTotalNumberOfBytes = (uint64_t)fs.f_blocks * fs.f_frsize;
    if (lpTotalNumberOfFreeBytes) *lpTotalNumberOfFreeBytes = (uint64_t)fs.f_bfree * fs.f_frsize;
    return 1;
}
