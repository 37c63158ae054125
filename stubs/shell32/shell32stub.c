/* Stand-in for Windows' shell32.dll: a Linux shared library with the one function src/Form1.vb
 * declares, SHFileOperation, taking the SHFILEOPSTRUCTW declared there (x64 layout, UTF-16 strings).
 * FO_DELETE with FOF_ALLOWUNDO moves each path of pFrom (a list of UTF-16 paths, each closed by a
 * NUL, the list by a second NUL) into the desktop's trash, the freedesktop.org Trash folder under
 * $XDG_DATA_HOME, else ~/.local/share/Trash: the file goes under files/ and a .trashinfo naming
 * its old path and the deletion time under info/. A name already in the trash gets a number:
 * clip.mp4, clip.2.mp4, clip.3.mp4 ... It returns 0 when every path was moved, otherwise the errno
 * of the path that could not be (or EINVAL for any other operation). */
#define _GNU_SOURCE
#include <errno.h>
#include <fcntl.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <time.h>
#include <unistd.h>

typedef struct {
    void *hwnd;
    unsigned int wFunc;
    const uint16_t *pFrom, *pTo;
    unsigned short fFlags;
    int fAnyOperationsAborted;
    void *hNameMappings;
    const uint16_t *lpszProgressTitle;
} SHFILEOPSTRUCTW;

#define FO_DELETE 3
#define FOF_ALLOWUNDO 0x40

/* One UTF-16 path to UTF-8 in out; returns the UTF-16 units read, NUL included. */
static size_t utf8(const uint16_t *w, char *out, size_t cap) {
    size_t i = 0, n = 0;
    for (; w[i]; i++) {
        uint32_t c = w[i];
        if (c >= 0xD800 && c < 0xDC00 && w[i + 1] >= 0xDC00 && w[i + 1] < 0xE000)
            c = 0x10000 + ((c - 0xD800) << 10) + (w[++i] - 0xDC00);
        if (n + 5 >= cap) continue;
        if (c < 0x80) out[n++] = c;
        else if (c < 0x800) { out[n++] = 0xC0 | c >> 6; out[n++] = 0x80 | (c & 63); }
        else if (c < 0x10000) { out[n++] = 0xE0 | c >> 12; out[n++] = 0x80 | (c >> 6 & 63); out[n++] = 0x80 | (c & 63); }
        else { out[n++] = 0xF0 | c >> 18; out[n++] = 0x80 | (c >> 12 & 63); out[n++] = 0x80 | (c >> 6 & 63); out[n++] = 0x80 | (c & 63); }
    }
    out[n] = 0;
    return i + 1;
}

static void mkdirs(char *dir) {
    for (char *p = dir + 1; *p; p++)
        if (*p == '/') { *p = 0; mkdir(dir, 0700); *p = '/'; }
    mkdir(dir, 0700);
}

static int trash(const char *given) {
    char path[4096], trashdir[4096], dir[4096 + 16], name[1024], file[8192], info[8192];
    if (given[0] == '/') snprintf(path, sizeof path, "%s", given);
    else if (getcwd(dir, sizeof dir)) snprintf(path, sizeof path, "%s/%s", dir, given);
    else return errno;
    const char *data = getenv("XDG_DATA_HOME"), *home = getenv("HOME");
    if (data && *data) snprintf(trashdir, sizeof trashdir, "%s/Trash", data);
    else snprintf(trashdir, sizeof trashdir, "%s/.local/share/Trash", home ? home : "");
    snprintf(dir, sizeof dir, "%s/files", trashdir); mkdirs(dir);
    snprintf(dir, sizeof dir, "%s/info", trashdir); mkdirs(dir);

    const char *base = strrchr(path, '/') + 1, *dot = strrchr(base, '.');
    if (!dot || dot == base) dot = base + strlen(base);
    /* The .trashinfo is made first, with O_EXCL, so that it reserves the name. */
    int fd = -1;
    for (int n = 1; fd < 0; n++) {
        if (n == 1) snprintf(name, sizeof name, "%s", base);
        else snprintf(name, sizeof name, "%.*s.%d%s", (int)(dot - base), base, n, dot);
        snprintf(info, sizeof info, "%s/info/%s.trashinfo", trashdir, name);
        snprintf(file, sizeof file, "%s/files/%s", trashdir, name);
        if (access(file, F_OK) == 0) continue;
        fd = open(info, O_WRONLY | O_CREAT | O_EXCL, 0600);
        if (fd < 0 && errno != EEXIST) return errno;
    }
    FILE *fp = fdopen(fd, "w");
    fputs("[Trash Info]\nPath=", fp);
    for (const unsigned char *p = (const unsigned char *)path; *p; p++)
        if ((*p >= 'A' && *p <= 'Z') || (*p >= 'a' && *p <= 'z') || (*p >= '0' && *p <= '9') || strchr("/-._~", *p)) fputc(*p, fp);
        else fprintf(fp, "%%%02X", *p);
    char when[32];
    time_t now = time(NULL);
    strftime(when, sizeof when, "%Y-%m-%dT%H:%M:%S", localtime(&now));
    fprintf(fp, "\nDeletionDate=%s\n", when);
    fclose(fp);
    if (rename(path, file) == 0) return 0;
    int why = errno;
    unlink(info);
    return why;
}

int SHFileOperation(SHFILEOPSTRUCTW *op) {
    char path[4096];
    op->fAnyOperationsAborted = 0;
    if (op->wFunc != FO_DELETE || !(op->fFlags & FOF_ALLOWUNDO) || !op->pFrom) return EINVAL;
    for (const uint16_t *w = op->pFrom; *w; ) {
        w += utf8(w, path, sizeof path);
        int why = trash(path);
        if (why) return why;
    }
    return 0;
}
