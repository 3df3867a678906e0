/* Stand-in for user32 and kernel32 and the Explorer windows, for running DeleteWarning under Mono
 * where no Windows desktop is to be had. Built as libuser32.so, with libkernel32.so naming the same
 * library, so that both DLL names share one state. It holds only the functions that the program
 * calls.
 *
 * The windows are read from the text file named by STUB_WINDOWS, again whenever it changes: one
 * window a line, "handle parent top|child class text", the text in UTF-8 being the rest of the
 * line; blank lines and lines starting with '#' are passed over. A top-level window's parent is
 * its owner. A msctls_statusbar32's text holds its parts split by '|'. Each window of the list is
 * in the process named by its top-level ancestor's handle. The A functions give and take
 * Shift-JIS text; WM_SETTEXT prints "WM_SETTEXT handle text" to standard output. */
#include <iconv.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>

#define WM_SETTEXT 0x0C
#define WM_GETTEXT 0x0D
#define SB_GETTEXT 0x402
#define SB_GETTEXTLENGTH 0x403
#define SB_GETPARTS 0x406
#define MAX_WINDOWS 256
#define MAX_BLOCKS 64
#define BLOCK_SPAN 0x10000

typedef int (*EnumProc)(int hWnd, int lParam);

struct window { int handle, parent, top; char cls[64]; char *text; };
static struct window windows[MAX_WINDOWS];
static int window_count, enumerating;
static struct stat loaded;
static char loaded_path[4096];

static int process_handles[MAX_BLOCKS];             /* process handle i+1 -> its process id */
static struct { int process, size; char *data; } blocks[MAX_BLOCKS]; /* block i at (i+1)*BLOCK_SPAN */

static void load(void)
{
    const char *path = getenv("STUB_WINDOWS");
    struct stat st;
    char line[2048];
    FILE *f;
    if (enumerating || path == NULL || stat(path, &st) != 0) return;
    if (strcmp(path, loaded_path) == 0 && st.st_size == loaded.st_size
        && st.st_mtim.tv_sec == loaded.st_mtim.tv_sec && st.st_mtim.tv_nsec == loaded.st_mtim.tv_nsec) return;
    if ((f = fopen(path, "r")) == NULL) return;
    while (window_count > 0) free(windows[--window_count].text);
    while (window_count < MAX_WINDOWS && fgets(line, sizeof line, f) != NULL) {
        struct window *w = &windows[window_count];
        char kind[8];
        int used = 0;
        line[strcspn(line, "\r\n")] = 0;
        if (line[0] == '#' || sscanf(line, "%d %d %7s %63s %n", &w->handle, &w->parent, kind, w->cls, &used) < 4) continue;
        w->top = strcmp(kind, "top") == 0;
        w->text = strdup(used > 0 ? line + used : "");
        window_count++;
    }
    fclose(f);
    loaded = st;
    snprintf(loaded_path, sizeof loaded_path, "%s", path);
}

static struct window *find(int handle)
{
    int i;
    load();
    for (i = 0; i < window_count; i++)
        if (windows[i].handle == handle) return &windows[i];
    return NULL;
}

/* Converts between UTF-8 and Shift-JIS; gives the length written, NUL not counted. */
static int convert(const char *to, const char *from, const char *text, size_t length, char *out, size_t size)
{
    iconv_t cd = iconv_open(to, from);
    char *in = (char *)text, *o = out;
    size_t left = size - 1;
    iconv(cd, &in, &length, &o, &left);
    iconv_close(cd);
    *o = 0;
    return (int)(o - out);
}

/* Copies at most max-1 bytes of text, as Shift-JIS, and a NUL into buf. */
static int copy_sjis(const char *text, char *buf, int max)
{
    char sjis[2048];
    int n = convert("CP932", "UTF-8", text, strlen(text), sjis, sizeof sjis);
    if (max <= 0) return 0;
    if (n > max - 1) n = max - 1;
    memcpy(buf, sjis, n);
    buf[n] = 0;
    return n;
}

/* Part idx of a status bar's text, as Shift-JIS with a NUL; gives its length. */
static int status_part(const struct window *w, int idx, char *out, int size)
{
    char part[2048];
    const char *p = w->text;
    size_t n;
    while (idx-- > 0 && p != NULL) p = (p = strchr(p, '|')) ? p + 1 : NULL;
    n = p == NULL ? 0 : strcspn(p, "|");
    if (n >= sizeof part) n = sizeof part - 1;
    memcpy(part, p == NULL ? "" : p, n);
    part[n] = 0;
    return copy_sjis(part, out, size);
}

static int parts(const struct window *w)
{
    int n = 1;
    const char *p;
    for (p = w->text; (p = strchr(p, '|')) != NULL; p++) n++;
    return n;
}

int GetParent(int hWnd)
{
    struct window *w = find(hWnd);
    return w == NULL ? 0 : w->parent;
}

static int process_of(int hWnd)
{
    struct window *w = find(hWnd);
    while (w != NULL && !w->top) w = find(w->parent);
    return w == NULL ? 0 : w->handle;
}

static char *block_at(int process, uint32_t address, int size)
{
    uint32_t i = address / BLOCK_SPAN - 1, offset = address % BLOCK_SPAN;
    if (address < BLOCK_SPAN || i >= MAX_BLOCKS || blocks[i].data == NULL || blocks[i].process != process
        || size < 0 || offset + size > (uint32_t)blocks[i].size) return NULL;
    return blocks[i].data + offset;
}

static int run_enum(int hParent, EnumProc proc, int lParam)
{
    int i, result = 1;
    load();
    enumerating++;
    for (i = 0; i < window_count && result; i++) {
        struct window *w = &windows[i];
        int listed = 0;
        if (hParent == 0) listed = w->top;
        else if (!w->top) {
            struct window *p = w;
            while (p != NULL && !p->top && !listed) {
                listed = p->parent == hParent;
                p = find(p->parent);
            }
        }
        if (listed && proc(w->handle, lParam) == 0) result = 0;
    }
    enumerating--;
    return result;
}

int EnumWindows(EnumProc proc, int lParam) { return run_enum(0, proc, lParam); }

int EnumChildWindows(int hWndParent, EnumProc proc, int lParam) { return run_enum(hWndParent, proc, lParam); }

int GetClassNameA(int hWnd, char *buf, int max)
{
    struct window *w = find(hWnd);
    return w == NULL ? 0 : copy_sjis(w->cls, buf, max);
}

/* lParam is a pointer for WM_GETTEXT and WM_SETTEXT, and a 32-bit address in the window's
 * process for SB_GETTEXT. */
int SendMessageA(int hWnd, int msg, int wParam, intptr_t lParam)
{
    struct window *w = find(hWnd);
    char text[2048];
    char *to;
    int n;
    if (w == NULL) return 0;
    switch (msg) {
    case WM_GETTEXT:
        return copy_sjis(w->text, (char *)lParam, wParam);
    case WM_SETTEXT:
        convert("UTF-8", "CP932", (char *)lParam, strlen((char *)lParam), text, sizeof text);
        free(w->text);
        w->text = strdup(text);
        printf("WM_SETTEXT %d %s\n", hWnd, text);
        fflush(stdout);
        return 1;
    case SB_GETPARTS:
        return parts(w);
    case SB_GETTEXTLENGTH:
        return status_part(w, wParam, text, sizeof text) & 0xFFFF;
    case SB_GETTEXT:
        n = status_part(w, wParam, text, sizeof text);
        to = block_at(process_of(hWnd), (uint32_t)lParam, n + 1);
        if (to == NULL) return 0;
        memcpy(to, text, n + 1);
        return n;
    }
    return 0;
}

int GetWindowThreadProcessId(int hWnd, int *processId)
{
    int process = process_of(hWnd);
    if (processId != NULL) *processId = process;
    return process;
}

int OpenProcess(int access, int inherit, int processId)
{
    int i;
    struct window *w = find(processId);
    if (w == NULL || !w->top) return 0;
    for (i = 0; i < MAX_BLOCKS; i++)
        if (process_handles[i] == 0) { process_handles[i] = processId; return i + 1; }
    return 0;
}

static int process_by_handle(int hProcess)
{
    return hProcess < 1 || hProcess > MAX_BLOCKS ? 0 : process_handles[hProcess - 1];
}

int CloseHandle(int hObject)
{
    if (process_by_handle(hObject) == 0) return 0;
    process_handles[hObject - 1] = 0;
    return 1;
}

int VirtualAllocEx(int hProcess, int address, int size, int type, int protect)
{
    int i, process = process_by_handle(hProcess);
    if (process == 0 || size <= 0 || size > BLOCK_SPAN) return 0;
    for (i = 0; i < MAX_BLOCKS; i++)
        if (blocks[i].data == NULL) {
            blocks[i].process = process;
            blocks[i].size = size;
            blocks[i].data = calloc(1, size);
            return (i + 1) * BLOCK_SPAN;
        }
    return 0;
}

int VirtualFreeEx(int hProcess, int address, int size, int type)
{
    uint32_t i = (uint32_t)address / BLOCK_SPAN - 1;
    if (block_at(process_by_handle(hProcess), (uint32_t)address, 0) == NULL || (uint32_t)address % BLOCK_SPAN) return 0;
    free(blocks[i].data);
    blocks[i].data = NULL;
    return 1;
}

/* The program passes no address for the count of bytes copied. */
int ReadProcessMemory(int hProcess, int address, char *buf, int size, int copied)
{
    char *from = block_at(process_by_handle(hProcess), (uint32_t)address, size);
    if (from == NULL) return 0;
    memcpy(buf, from, size);
    return 1;
}

int WriteProcessMemory(int hProcess, int address, const char *buf, int size, int copied)
{
    char *to = block_at(process_by_handle(hProcess), (uint32_t)address, size);
    if (to == NULL) return 0;
    memcpy(to, buf, size);
    return 1;
}
