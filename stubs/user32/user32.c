/* Stand-in for Windows' user32.dll: the window lookup and message posting that the add-ins call.
 * Windows are the ones a program registers here (the LordaLia client stand-in does); each is a
 * file "<hwnd>.win" (owner pid, title) in USER32_STUB_DIR (default /tmp/user32-stub-<uid>), and a
 * message posted to it is a line appended to "<hwnd>.queue", which the owner reads. Strings come
 * as UTF-8 or UTF-16, whichever the caller's marshalling gives. */
#include <dirent.h>
#include <errno.h>
#include <signal.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/file.h>
#include <sys/stat.h>
#include <unistd.h>

static const char *stub_dir(void) {
    static char dir[512];
    const char *env = getenv("USER32_STUB_DIR");
    if (env && *env) snprintf(dir, sizeof dir, "%s", env);
    else snprintf(dir, sizeof dir, "/tmp/user32-stub-%d", (int)getuid());
    mkdir(dir, 0700);
    return dir;
}

/* UTF-16 (ASCII titles have every second byte 0) or UTF-8, into UTF-8. */
static void to_utf8(const void *s, char *out, size_t n) {
    const unsigned char *b = s;
    size_t i = 0;
    if (!s) { out[0] = 0; return; }
    if (b[0] && !b[1]) {
        const uint16_t *w = s;
        for (; *w && i + 4 < n; w++) {
            if (*w < 0x80) out[i++] = (char)*w;
            else if (*w < 0x800) { out[i++] = 0xC0 | (*w >> 6); out[i++] = 0x80 | (*w & 0x3F); }
            else { out[i++] = 0xE0 | (*w >> 12); out[i++] = 0x80 | ((*w >> 6) & 0x3F); out[i++] = 0x80 | (*w & 0x3F); }
        }
        out[i] = 0;
    } else snprintf(out, n, "%s", (const char *)s);
}

/* Reads a window's owner and title; a window whose owner has gone is removed. */
static int read_window(intptr_t hwnd, int *pid, char *title, size_t n) {
    char path[600];
    snprintf(path, sizeof path, "%s/%ld.win", stub_dir(), (long)hwnd);
    FILE *f = fopen(path, "r");
    if (!f) return 0;
    int ok = fscanf(f, "%d\n", pid) == 1 && fgets(title, (int)n, f) != NULL;
    fclose(f);
    if (!ok) return 0;
    title[strcspn(title, "\n")] = 0;
    if (kill(*pid, 0) != 0 && errno == ESRCH) {
        unlink(path);
        snprintf(path, sizeof path, "%s/%ld.queue", stub_dir(), (long)hwnd);
        unlink(path);
        return 0;
    }
    return 1;
}

/* The next window after hwndAfter (all of them when 0) whose title matches; a null title or class
 * matches any. Only top-level windows exist here, so the parent is not looked at. */
intptr_t FindWindowEx(intptr_t parent, intptr_t after, const void *cls, const void *title) {
    char want[512], have[512];
    int pid;
    intptr_t best = 0;
    DIR *d = opendir(stub_dir());
    struct dirent *e;
    (void)parent; (void)cls;
    to_utf8(title, want, sizeof want);
    if (!d) return 0;
    while ((e = readdir(d)) != NULL) {
        char *end;
        long h = strtol(e->d_name, &end, 10);
        if (strcmp(end, ".win") != 0 || h <= after) continue;
        if (!read_window(h, &pid, have, sizeof have)) continue;
        if (title && strcmp(want, have) != 0) continue;
        if (best == 0 || h < best) best = h;
    }
    closedir(d);
    return best;
}
intptr_t FindWindowExA(intptr_t p, intptr_t a, const void *c, const void *t) { return FindWindowEx(p, a, c, t); }
intptr_t FindWindowExW(intptr_t p, intptr_t a, const void *c, const void *t) { return FindWindowEx(p, a, c, t); }
intptr_t FindWindow(const void *c, const void *t) { return FindWindowEx(0, 0, c, t); }
intptr_t FindWindowA(const void *c, const void *t) { return FindWindowEx(0, 0, c, t); }
intptr_t FindWindowW(const void *c, const void *t) { return FindWindowEx(0, 0, c, t); }

/* Answers the owner's pid, and its thread id (here the pid too); 0 for no such window. */
int GetWindowThreadProcessId(intptr_t hwnd, intptr_t *pid) {
    char title[512];
    int owner;
    if (!read_window(hwnd, &owner, title, sizeof title)) return 0;
    if (pid) *pid = owner;
    return owner;
}

int PostMessage(intptr_t hwnd, unsigned msg, intptr_t wparam, intptr_t lparam) {
    char path[600], title[512];
    int owner;
    if (!read_window(hwnd, &owner, title, sizeof title)) return 0;
    snprintf(path, sizeof path, "%s/%ld.queue", stub_dir(), (long)hwnd);
    FILE *f = fopen(path, "a");
    if (!f) return 0;
    flock(fileno(f), LOCK_EX);
    fprintf(f, "%u %ld %ld\n", msg, (long)wparam, (long)lparam);
    fclose(f);
    return 1;
}
int PostMessageA(intptr_t h, unsigned m, intptr_t w, intptr_t l) { return PostMessage(h, m, w, l); }
int PostMessageW(intptr_t h, unsigned m, intptr_t w, intptr_t l) { return PostMessage(h, m, w, l); }
/* No window procedure runs here: a sent message is delivered as a posted one. */
intptr_t SendMessage(intptr_t h, unsigned m, intptr_t w, intptr_t l) { return PostMessage(h, m, w, l); }
intptr_t SendMessageA(intptr_t h, unsigned m, intptr_t w, intptr_t l) { return PostMessage(h, m, w, l); }
intptr_t SendMessageW(intptr_t h, unsigned m, intptr_t w, intptr_t l) { return PostMessage(h, m, w, l); }

/* The window owner's side, which Windows does with CreateWindow and GetMessage. */
intptr_t StubCreateWindow(const void *title) {
    char path[600], t[512];
    intptr_t hwnd = getpid();
    to_utf8(title, t, sizeof t);
    snprintf(path, sizeof path, "%s/%ld.queue", stub_dir(), (long)hwnd);
    unlink(path);
    snprintf(path, sizeof path, "%s/%ld.win", stub_dir(), (long)hwnd);
    FILE *f = fopen(path, "w");
    if (!f) return 0;
    fprintf(f, "%d\n%s\n", (int)getpid(), t);
    fclose(f);
    return hwnd;
}

int StubDestroyWindow(intptr_t hwnd) {
    char path[600];
    snprintf(path, sizeof path, "%s/%ld.win", stub_dir(), (long)hwnd);
    unlink(path);
    snprintf(path, sizeof path, "%s/%ld.queue", stub_dir(), (long)hwnd);
    return unlink(path) == 0;
}

/* Takes the oldest message off the window's queue: 1 with it, 0 when the queue is empty. */
int StubPeekMessage(intptr_t hwnd, unsigned *msg, intptr_t *wparam, intptr_t *lparam) {
    char path[600], line[128];
    long w, l;
    int got = 0;
    snprintf(path, sizeof path, "%s/%ld.queue", stub_dir(), (long)hwnd);
    FILE *f = fopen(path, "r+");
    if (!f) return 0;
    flock(fileno(f), LOCK_EX);
    if (fgets(line, sizeof line, f) && sscanf(line, "%u %ld %ld", msg, &w, &l) == 3) {
        char rest[65536];
        size_t n = fread(rest, 1, sizeof rest, f);
        *wparam = w; *lparam = l; got = 1;
        rewind(f);
        fwrite(rest, 1, n, f);
        fflush(f);
        if (ftruncate(fileno(f), (off_t)n) != 0) got = 1;
    }
    fclose(f);
    return got;
}
