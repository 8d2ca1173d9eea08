/*
 * Stand-in for the Windows named-pipe calls of kernel32 (not to be had here): the link server's
 * status pipe (CreateNamedPipeA, ConnectNamedPipe, ReadFile, WriteFile, FlushFileBuffers,
 * DisconnectNamedPipe) and the manager's CallNamedPipeA. A pipe name such as \\.\pipe\VeldaLorLS
 * maps to the abstract local socket "VeldaLorLS" (one per network namespace), and the bytes that
 * both calls exchange travel over it. Mono loads it for "kernel32" as libkernel32.so beside the
 * programs.
 */
#include <stddef.h>
#include <string.h>
#include <sys/socket.h>
#include <sys/un.h>
#include <time.h>
#include <unistd.h>

#define MAX_HANDLES 1024
/* The connected client of each pipe handle, plus one (0: none). */
static int client_of[MAX_HANDLES];

static socklen_t pipe_address(const char *name, struct sockaddr_un *a) {
    const char *base = strrchr(name, '\\');
    base = base ? base + 1 : name;
    memset(a, 0, sizeof *a);
    a->sun_family = AF_UNIX;
    size_t n = strlen(base);
    if (n > sizeof a->sun_path - 1) n = sizeof a->sun_path - 1;
    memcpy(a->sun_path + 1, base, n);
    return (socklen_t)(offsetof(struct sockaddr_un, sun_path) + 1 + n);
}

int CreateNamedPipeA(const char *name, int open_mode, int pipe_mode, int max_instances,
                     int out_size, int in_size, int timeout, void *security) {
    struct sockaddr_un a;
    socklen_t len = pipe_address(name, &a);
    int fd = socket(AF_UNIX, SOCK_STREAM, 0);
    if (fd < 0 || fd >= MAX_HANDLES) return -1;
    if (bind(fd, (struct sockaddr *)&a, len) < 0 || listen(fd, max_instances) < 0) {
        close(fd);
        return -1;
    }
    client_of[fd] = 0;
    return fd;
}

int ConnectNamedPipe(int h, int overlapped) {
    if (h < 0 || h >= MAX_HANDLES) return 0;
    client_of[h] = accept(h, NULL, NULL) + 1;
    return client_of[h] > 0;
}

static int client(int h) { return (h >= 0 && h < MAX_HANDLES) ? client_of[h] - 1 : -1; }

static int read_all(int fd, void *buffer, int count) {
    int got = 0;
    while (got < count) {
        ssize_t n = read(fd, (char *)buffer + got, count - got);
        if (n <= 0) break;
        got += n;
    }
    return got;
}

int ReadFile(int h, void *buffer, int count, int *read_count, int overlapped) {
    *read_count = read_all(client(h), buffer, count);
    return *read_count == count;
}

int WriteFile(int h, const void *buffer, int count, int *written, int overlapped) {
    ssize_t n = write(client(h), buffer, count);
    *written = n < 0 ? 0 : (int)n;
    return n == count;
}

int FlushFileBuffers(int h) { return 1; }

int DisconnectNamedPipe(int h) {
    if (client(h) < 0) return 0;
    close(client(h));
    client_of[h] = 0;
    return 1;
}

/* Connects (retrying until timeout_ms), writes the request, reads the reply until the server
 * closes, and closes. */
int CallNamedPipeA(const char *name, const void *in, int in_size, void *out, int out_size,
                   int *read_count, int timeout_ms) {
    struct sockaddr_un a;
    socklen_t len = pipe_address(name, &a);
    *read_count = 0;
    for (int waited = 0;; waited += 100) {
        int fd = socket(AF_UNIX, SOCK_STREAM, 0);
        if (fd < 0) return 0;
        if (connect(fd, (struct sockaddr *)&a, len) == 0) {
            if (write(fd, in, in_size) != in_size) { close(fd); return 0; }
            *read_count = read_all(fd, out, out_size);
            close(fd);
            return 1;
        }
        close(fd);
        if (waited >= timeout_ms) return 0;
        struct timespec t = {0, 100 * 1000 * 1000};
        nanosleep(&t, NULL);
    }
}
