/* Stand-in for the Windows DLLs and C run-time functions that part 002 declares (kernel32,
 * user32, advapi32, gdi32, msvcrt, the STL's msvcp140), for a 32-bit Mono on Linux. It is no
 * Windows: only the called functions, doing plain work: global memory blocks, a clipboard that
 * keeps what was set, windows with ids, places and user data, a list view that answers the
 * messages the helpers send, a registry held in memory (HKEY_LOCAL_MACHINE read-only, as for a
 * standard user), real files and INI files, colours returned as asked, handles as small numbers,
 * UTF-16 strings, and a _vsnwprintf for %s %c %d %i %u %x %X %% with flags - 0 and a width.
 * The C run-time functions carry the prefix crt_; the Mono config maps their names to them. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <unistd.h>
#include <sys/stat.h>

typedef uint16_t wchar;
typedef uintptr_t handle;
#define MAX 256

/* ---- UTF-16 strings ---- */
unsigned crt_wcslen(const wchar *s) { unsigned n = 0; while (s[n]) n++; return n; }
int crt_wcscmp(const wchar *a, const wchar *b) { while (*a && *a == *b) a++, b++; return (*a > *b) - (*a < *b); }
void *crt_memcpy(void *d, const void *s, unsigned n) { return memcpy(d, s, n); }
void *crt_memset(void *d, int c, unsigned n) { return memset(d, c, n); }
void crt_free(void *p) { free(p); }

static wchar fold(wchar c) { return c >= 'a' && c <= 'z' ? c - 32 : c; }
static int same(const wchar *a, const wchar *b, unsigned n) /* n chars of a against all of b */
{
    unsigned i = 0;
    for (; i < n && b[i] && fold(a[i]) == fold(b[i]); i++) ;
    return i == n && !b[i];
}
static wchar *wdup(const wchar *s, unsigned n) { wchar *d = calloc(n + 1, 2); memcpy(d, s, n * 2); return d; }
/* A path in UTF-8, backslashes turned to slashes. */
static char *narrow(const wchar *s)
{
    char *d = malloc(crt_wcslen(s) * 3 + 1), *p = d;
    for (; *s; s++) {
        wchar c = *s == '\\' ? '/' : *s;
        if (c < 0x80) *p++ = (char)c;
        else if (c < 0x800) *p++ = 0xC0 | c >> 6, *p++ = 0x80 | (c & 63);
        else *p++ = 0xE0 | c >> 12, *p++ = 0x80 | (c >> 6 & 63), *p++ = 0x80 | (c & 63);
    }
    *p = 0;
    return d;
}
static unsigned copyout(wchar *dst, unsigned size, const wchar *src, unsigned n)
{
    if (!size) return 0;
    if (n > size - 1) n = size - 1;
    memcpy(dst, src, n * 2);
    dst[n] = 0;
    return n;
}

/* Windows' _vsnwprintf: at most count chars; returns -1 when cut short, and adds the terminator
 * only when there is room. args is the x86 va_list: 4-byte slots. */
int crt__vsnwprintf(wchar *buf, unsigned count, const wchar *fmt, const uint8_t *args)
{
    unsigned n = 0;
    int over = 0;
#define PUT(c) do { if (n < count) buf[n] = (c); else over = 1; n++; } while (0)
    for (; *fmt; fmt++) {
        if (*fmt != '%') { PUT(*fmt); continue; }
        int left = 0, zero = 0, width = 0, neg = 0;
        for (fmt++; *fmt == '-' || *fmt == '0'; fmt++) *fmt == '-' ? (left = 1) : (zero = 1);
        for (; *fmt >= '0' && *fmt <= '9'; fmt++) width = width * 10 + (*fmt - '0');
        if (*fmt == 'l' || *fmt == 'h' || *fmt == 'w') fmt++;
        wchar tmp[16], *text = tmp;
        unsigned len = 0;
        if (*fmt == 's') {
            text = *(wchar **)args; args += 4;
            if (!text) text = (wchar *)u"(null)";
            len = crt_wcslen(text);
        } else if (*fmt == 'c') {
            tmp[0] = (wchar)*(uint32_t *)args; args += 4; len = 1;
        } else if (*fmt == '%') {
            tmp[0] = '%'; len = 1;
        } else {
            uint32_t v = *(uint32_t *)args, base = (*fmt == 'x' || *fmt == 'X') ? 16 : 10;
            neg = (*fmt == 'd' || *fmt == 'i') && (int32_t)v < 0;
            char digits[12];
            int k = 0;
            args += 4;
            if (neg) v = -v;
            do { digits[k++] = "0123456789abcdef0123456789ABCDEF"[v % base + (*fmt == 'X' ? 16 : 0)]; v /= base; } while (v);
            if (neg) tmp[len++] = '-';
            while (k) tmp[len++] = digits[--k];
        }
        if (neg && zero && !left) { PUT('-'); text++; len--; width--; } /* zeros go after the sign */
        for (int pad = width - (int)len; !left && pad > 0; pad--) PUT(zero ? '0' : ' ');
        for (unsigned i = 0; i < len; i++) PUT(text[i]);
        for (int pad = width - (int)len; left && pad > 0; pad--) PUT(' ');
    }
    if (over || n > count) return -1;
    if (n < count) buf[n] = 0;
    return (int)n;
}

/* __std_find_trivial_4: the first element equal to val, or last. */
void *crt_find_trivial_4(const uint32_t *first, const uint32_t *last, uint32_t val)
{
    while (first != last && *first != val) first++;
    return (void *)first;
}

/* ---- kernel32 ---- */
static struct { void *ptr; unsigned size; } blocks[MAX];
handle GlobalAlloc(unsigned flags, unsigned bytes)
{
    for (int i = 0; i < MAX; i++)
        if (!blocks[i].ptr) {
            blocks[i].ptr = (flags & 0x40) ? calloc(1, bytes + 1) : malloc(bytes + 1);
            blocks[i].size = bytes;
            return i + 1;
        }
    return 0;
}
void *GlobalLock(handle h) { return h && h <= MAX ? blocks[h - 1].ptr : NULL; }
int GlobalUnlock(handle h) { return 0; }
handle GlobalFree(handle h)
{
    if (!GlobalLock(h)) return h;
    free(blocks[h - 1].ptr);
    blocks[h - 1].ptr = NULL;
    return 0;
}
void Sleep(unsigned ms) { usleep(ms * 1000u); }
int CreateDirectoryW(const wchar *path, void *sa) { char *p = narrow(path); int ok = mkdir(p, 0777) == 0; free(p); return ok; }
int DeleteFileW(const wchar *path) { char *p = narrow(path); int ok = unlink(p) == 0; free(p); return ok; }
int CopyFileW(const wchar *from, const wchar *to, int failIfExists)
{
    char *a = narrow(from), *b = narrow(to), chunk[4096];
    int ok = 0;
    size_t n;
    FILE *in = fopen(a, "rb"), *out = NULL;
    if (in && !(failIfExists && access(b, F_OK) == 0) && (out = fopen(b, "wb"))) {
        while ((n = fread(chunk, 1, sizeof chunk, in)) > 0) fwrite(chunk, 1, n, out);
        ok = 1;
    }
    if (in) fclose(in);
    if (out) fclose(out);
    free(a), free(b);
    return ok;
}
/* Reads [section] key=value from a real INI file (ASCII); the default where it stands not. */
unsigned GetPrivateProfileStringW(const wchar *app, const wchar *key, const wchar *def, wchar *out, unsigned size, const wchar *file)
{
    char *path = narrow(file), line[1024];
    FILE *f = fopen(path, "r");
    int in = 0;
    free(path);
    while (f && fgets(line, sizeof line, f)) {
        wchar w[1024];
        unsigned n = 0, s = 0, e;
        for (char *c = line; *c && *c != '\r' && *c != '\n'; c++) w[n++] = (unsigned char)*c;
        while (s < n && w[s] == ' ') s++;
        if (s < n && w[s] == '[') {
            for (e = s + 1; e < n && w[e] != ']'; e++) ;
            in = same(w + s + 1, app, e - s - 1);
            continue;
        }
        for (e = s; e < n && w[e] != '='; e++) ;
        if (!in || e == n) continue;
        unsigned k = e;
        while (k > s && w[k - 1] == ' ') k--;
        if (!same(w + s, key, k - s)) continue;
        for (e++; e < n && w[e] == ' '; e++) ;
        while (n > e && w[n - 1] == ' ') n--;
        fclose(f);
        return copyout(out, size, w + e, n - e);
    }
    if (f) fclose(f);
    return copyout(out, size, def ? def : u"", def ? crt_wcslen(def) : 0);
}

/* ---- user32: clipboard ---- */
static int clipOpen;
static handle clip[32];
int OpenClipboard(handle owner) { if (clipOpen) return 0; return clipOpen = 1; }
int CloseClipboard(void) { if (!clipOpen) return 0; clipOpen = 0; return 1; }
int EmptyClipboard(void)
{
    if (!clipOpen) return 0;
    for (int i = 0; i < 32; i++) if (clip[i]) GlobalFree(clip[i]), clip[i] = 0;
    return 1;
}
handle SetClipboardData(unsigned format, handle mem)
{
    if (!clipOpen || format >= 32) return 0;
    if (clip[format] && clip[format] != mem) GlobalFree(clip[format]);
    return clip[format] = mem;
}
handle GetClipboardData(unsigned format) { return clipOpen && format < 32 ? clip[format] : 0; }

/* ---- user32: windows and the list view ---- */
typedef struct { wchar *text; intptr_t param; unsigned state; } item;
static struct window {
    int used, id, kind; /* kind 1: list view, 2: its header */
    handle parent, owner, header, font;
    int rect[4];
    intptr_t userData;
    unsigned exStyle;
    int columns, items;
    wchar *column[32];
    item item[MAX];
} windows[64];
static struct window *win(handle h) { return h && h <= 64 && windows[h - 1].used ? &windows[h - 1] : NULL; }

handle CreateWindowExW(unsigned ex, const wchar *cls, const wchar *name, unsigned style, int x, int y, int w, int h,
                       handle parent, intptr_t menu, void *inst, void *param)
{
    for (int i = 0; i < 64; i++) {
        struct window *n = &windows[i];
        if (n->used) continue;
        memset(n, 0, sizeof *n);
        n->used = 1;
        n->id = (style & 0x40000000) ? (int)menu : 0;
        if (style & 0x40000000) n->parent = parent; else n->owner = parent;
        n->rect[0] = x, n->rect[1] = y, n->rect[2] = x + w, n->rect[3] = y + h;
        if (cls && same(cls, u"SysListView32", crt_wcslen(cls))) {
            n->kind = 1;
            n->header = CreateWindowExW(0, u"SysHeader32", NULL, 0x40000000, 0, 0, w, 20, i + 1, 0, NULL, NULL);
            windows[n->header - 1].kind = 2;
        }
        return i + 1;
    }
    return 0;
}
handle GetDesktopWindow(void)
{
    static handle desktop;
    if (!desktop) desktop = CreateWindowExW(0, u"#32769", NULL, 0, 0, 0, 1024, 768, 0, 0, NULL, NULL);
    return desktop;
}
/* GW_OWNER (4), GW_CHILD (5), and GW_HWNDNEXT (2) among the children of one window. */
handle GetWindow(handle h, unsigned cmd)
{
    struct window *w = win(h);
    if (!w || cmd == 4) return w ? w->owner : 0;
    handle parent = cmd == 5 ? h : w->parent;
    if (cmd != 5 && (cmd != 2 || !parent)) return 0;
    for (handle c = cmd == 5 ? 1 : h + 1; c <= 64; c++)
        if (win(c) && win(c)->parent == parent) return c;
    return 0;
}
handle GetDlgItem(handle dlg, int id)
{
    for (handle c = 1; c <= 64; c++) if (win(c) && win(c)->parent == dlg && win(c)->id == id) return c;
    return 0;
}
int GetDlgCtrlID(handle h) { return win(h) ? win(h)->id : 0; }
int SetWindowLongW(handle h, int index, int value)
{
    struct window *w = win(h);
    if (!w || index != -21) return 0;
    int old = (int)w->userData;
    w->userData = value;
    return old;
}
int GetWindowLongW(handle h, int index) { return win(h) && index == -21 ? (int)win(h)->userData : 0; }
int GetWindowRect(handle h, int *rect) { if (!win(h)) return 0; memcpy(rect, win(h)->rect, 16); return 1; }
int MoveWindow(handle h, int x, int y, int w, int ht, int repaint)
{
    if (!win(h)) return 0;
    int *r = win(h)->rect;
    r[0] = x, r[1] = y, r[2] = x + w, r[3] = y + ht;
    return 1;
}
handle GetWindowDC(handle h) { return 1; }
int ReleaseDC(handle h, handle dc) { return 1; }
int MessageBoxW(handle h, const wchar *text, const wchar *caption, unsigned type) { return 1; /* IDOK: nobody sees it */ }
/* Height of the text at 16 a line; DT_CALCRECT (0x400) sizes the rectangle at 8 a character. */
int DrawTextW(handle dc, const wchar *text, int cch, int *rect, unsigned format)
{
    int lines = 1, width = 0, run = 0;
    if (cch < 0) cch = (int)crt_wcslen(text);
    for (int i = 0; i < cch; i++, run++) if (text[i] == '\n') lines++, run = -1; else if (run + 1 > width) width = run + 1;
    if (format & 0x400) rect[2] = rect[0] + 8 * width, rect[3] = rect[1] + 16 * lines;
    return 16 * lines;
}

/* The 32-bit LVCOLUMNW and LVITEMW as far as they are read. */
typedef struct { unsigned mask; int fmt, cx; wchar *text; int cchTextMax, subItem; } lvcolumn;
typedef struct { unsigned mask; int item, subItem; unsigned state, stateMask; wchar *text; int cchTextMax, image; intptr_t param; } lvitem;

int SendMessageW(handle h, unsigned msg, uintptr_t wp, intptr_t lp)
{
    struct window *w = win(h);
    if (!w) return 0;
    if (msg == 48) { w->font = wp; return 0; }                      /* WM_SETFONT */
    if (msg == 49) return (int)w->font;                              /* WM_GETFONT */
    if (w->kind == 2 && msg == 4608) return win(w->parent)->columns; /* HDM_GETITEMCOUNT */
    if (w->kind != 1) return 0;
    int i = (int)wp;
    lvitem *it = (lvitem *)lp;
    lvcolumn *col = (lvcolumn *)lp;
    switch (msg) {
    case 4100: return w->items;                                      /* LVM_GETITEMCOUNT */
    case 4127: return (int)w->header;                                /* LVM_GETHEADER */
    case 4150: { unsigned old = w->exStyle; w->exStyle = (old & ~wp) | (lp & wp); return (int)old; } /* LVM_SETEXTENDEDLISTVIEWSTYLE */
    case 4151: return (int)w->exStyle;                               /* LVM_GETEXTENDEDLISTVIEWSTYLE */
    case 4140: return i >= 0 && i < w->items ? (int)(w->item[i].state & lp) : 0; /* LVM_GETITEMSTATE */
    case 4139:                                                       /* LVM_SETITEMSTATE, -1 for all */
        for (int k = 0; k < w->items; k++)
            if (i == -1 || k == i) w->item[k].state = (w->item[k].state & ~it->stateMask) | (it->state & it->stateMask);
        return 1;
    case 4108:                                                       /* LVM_GETNEXTITEM */
        for (int k = i + 1; k < w->items; k++) if (!lp || (w->item[k].state & lp)) return k;
        return -1;
    case 4104:                                                       /* LVM_DELETEITEM */
        if (i < 0 || i >= w->items) return 0;
        free(w->item[i].text);
        memmove(&w->item[i], &w->item[i + 1], (w->items - i - 1) * sizeof(item));
        w->items--;
        return 1;
    case 4173:                                                       /* LVM_INSERTITEMW */
        if (w->items == MAX) return -1;
        i = it->item < 0 || it->item > w->items ? w->items : it->item;
        memmove(&w->item[i + 1], &w->item[i], (w->items - i) * sizeof(item));
        w->items++;
        w->item[i].text = wdup((it->mask & 1) && it->text ? it->text : u"", (it->mask & 1) && it->text ? crt_wcslen(it->text) : 0);
        w->item[i].param = (it->mask & 4) ? it->param : 0;
        w->item[i].state = (it->mask & 8) ? it->state & it->stateMask : 0;
        return i;
    case 4171:                                                       /* LVM_GETITEMW */
        if (it->item < 0 || it->item >= w->items) return 0;
        if (it->mask & 1) copyout(it->text, it->cchTextMax, w->item[it->item].text, crt_wcslen(w->item[it->item].text));
        if (it->mask & 4) it->param = w->item[it->item].param;
        if (it->mask & 8) it->state = w->item[it->item].state & it->stateMask;
        return 1;
    case 4193:                                                       /* LVM_INSERTCOLUMNW */
        if (w->columns == 32) return -1;
        i = i > w->columns ? w->columns : i;
        memmove(&w->column[i + 1], &w->column[i], (w->columns - i) * sizeof(wchar *));
        w->columns++;
        w->column[i] = wdup(col->text, crt_wcslen(col->text));
        return i;
    case 4191:                                                       /* LVM_GETCOLUMNW */
        if (i < 0 || i >= w->columns) return 0;
        if (col->mask & 4) copyout(col->text, col->cchTextMax, w->column[i], crt_wcslen(w->column[i]));
        return 1;
    }
    return 0;
}

/* ---- gdi32 ---- */
static struct { int used; unsigned color; } objects[MAX];
unsigned GetNearestColor(handle dc, unsigned color) { return color; }
handle CreateSolidBrush(unsigned color)
{
    for (int i = 0; i < MAX; i++) if (!objects[i].used) { objects[i].used = 1, objects[i].color = color; return i + 1; }
    return 0;
}
int DeleteObject(handle h) { if (!h || h > MAX || !objects[h - 1].used) return 0; objects[h - 1].used = 0; return 1; }
/* A brush reads back as a LOGBRUSH: style BS_SOLID, its colour, no hatch. */
int GetObjectW(handle h, int size, void *out)
{
    if (!h || h > MAX || !objects[h - 1].used) return 0;
    if (!out) return 12;
    if (size < 12) return 0;
    uint32_t logBrush[3] = { 0, objects[h - 1].color, 0 };
    memcpy(out, logBrush, 12);
    return 12;
}

/* ---- advapi32: a registry in memory ---- */
typedef struct { wchar *name; unsigned type, size; uint8_t *data; } value;
static struct key { int used, parent, root, values; wchar *name; value value[32]; } keys[MAX];
static struct { int key, writable; } opened[MAX];
static int child(int parent, const wchar *name, unsigned n)
{
    for (int i = 0; i < MAX; i++) if (keys[i].used && keys[i].parent == parent && same(name, keys[i].name, n)) return i;
    return -1;
}
static int newKey(int parent, int root, const wchar *name, unsigned n)
{
    for (int i = 0; i < MAX; i++)
        if (!keys[i].used) { keys[i] = (struct key){ 1, parent, root, 0, wdup(name, n) }; return i; }
    return -1;
}
/* The node of a handle: a predefined root (0x80000000 + n) or an opened key. */
static int node(handle h, int *writable)
{
    if (h >= 0x80000000u && h <= 0x80000003u) {
        static const wchar *names[] = { u"HKEY_CLASSES_ROOT", u"HKEY_CURRENT_USER", u"HKEY_LOCAL_MACHINE", u"HKEY_USERS" };
        int root = (int)(h - 0x80000000u), k = child(-1, names[root], crt_wcslen(names[root]));
        if (k < 0) k = newKey(-1, root, names[root], crt_wcslen(names[root]));
        if (root == 2 && child(k, u"SOFTWARE", 8) < 0) newKey(k, 2, u"SOFTWARE", 8);
        *writable = root != 2;
        return k;
    }
    if (!h || h > MAX || !opened[h - 1].key) return -1;
    *writable = opened[h - 1].writable;
    return opened[h - 1].key - 1;
}
/* Walks sub from key; create makes what is missing. 2 is ERROR_FILE_NOT_FOUND, 5 ACCESS_DENIED. */
static int walk(handle h, const wchar *sub, int create, unsigned sam, handle *out, unsigned *disposition)
{
    int writable, k = node(h, &writable);
    if (k < 0) return 6;
    if (disposition) *disposition = 2;
    while (sub && *sub) {
        unsigned n = 0;
        while (sub[n] && sub[n] != '\\') n++;
        int next = child(k, sub, n);
        if (next < 0) {
            if (!create) return 2;
            if (keys[k].root == 2) return 5;
            next = newKey(k, keys[k].root, sub, n);
            if (disposition) *disposition = 1;
        }
        k = next;
        sub += n + (sub[n] == '\\');
    }
    if ((sam & 6) && keys[k].root == 2) return 5;                  /* KEY_SET_VALUE or KEY_CREATE_SUB_KEY under HKLM */
    for (int i = 0; i < MAX; i++)
        if (!opened[i].key) { opened[i].key = k + 1, opened[i].writable = (sam & 0x2) != 0; *out = i + 1; return 0; }
    return 8;
}
int RegOpenKeyExW(handle h, const wchar *sub, unsigned opt, unsigned sam, handle *out) { return walk(h, sub, 0, sam, out, NULL); }
int RegCreateKeyExW(handle h, const wchar *sub, unsigned r, wchar *cls, unsigned opt, unsigned sam, void *sa, handle *out, unsigned *disposition)
{
    return walk(h, sub, 1, sam, out, disposition);
}
int RegCloseKey(handle h) { if (!h || h > MAX || !opened[h - 1].key) return 6; opened[h - 1].key = 0; return 0; }
int RegFlushKey(handle h) { int w; return node(h, &w) < 0 ? 6 : 0; }
static value *find(int k, const wchar *name)
{
    for (int i = 0; i < keys[k].values; i++)
        if (same(name ? name : u"", keys[k].value[i].name, name ? crt_wcslen(name) : 0)) return &keys[k].value[i];
    return NULL;
}
int RegSetValueExW(handle h, const wchar *name, unsigned r, unsigned type, const uint8_t *data, unsigned size)
{
    int w, k = node(h, &w);
    if (k < 0) return 6;
    if (!w) return 5;
    value *v = find(k, name);
    if (!v) {
        if (keys[k].values == 32) return 8;
        v = &keys[k].value[keys[k].values++];
        v->name = wdup(name ? name : u"", name ? crt_wcslen(name) : 0);
    } else free(v->data);
    v->type = type, v->size = size, v->data = malloc(size + 1);
    memcpy(v->data, data, size);
    return 0;
}
/* 234 is ERROR_MORE_DATA: size then holds what is needed. */
int RegQueryValueExW(handle h, const wchar *name, unsigned *r, unsigned *type, uint8_t *data, unsigned *size)
{
    int w, k = node(h, &w);
    if (k < 0) return 6;
    value *v = find(k, name);
    if (!v) return 2;
    if (type) *type = v->type;
    if (data && *size < v->size) { *size = v->size; return 234; }
    if (data) memcpy(data, v->data, v->size);
    if (size) *size = v->size;
    return 0;
}
int RegDeleteValueW(handle h, const wchar *name)
{
    int w, k = node(h, &w);
    if (k < 0) return 6;
    if (!w) return 5;
    value *v = find(k, name);
    if (!v) return 2;
    free(v->name), free(v->data);
    *v = keys[k].value[--keys[k].values];
    return 0;
}
/* Deletes a subkey that has no subkeys of its own. */
int RegDeleteKeyW(handle h, const wchar *sub)
{
    int w, k = node(h, &w), n = (int)crt_wcslen(sub);
    if (k < 0) return 6;
    int d = child(k, sub, n);
    if (d < 0) return 2;
    if (keys[d].root == 2) return 5;
    for (int i = 0; i < MAX; i++) if (keys[i].used && keys[i].parent == d) return 5;
    keys[d].used = 0;
    return 0;
}
/* Writes the key's values to a new file, one "name type size hex" line each; 183 when it exists. */
int RegSaveKeyW(handle h, const wchar *file, void *sa)
{
    int w, k = node(h, &w);
    char *path = narrow(file);
    FILE *f = k < 0 || access(path, F_OK) == 0 ? NULL : fopen(path, "w");
    int rc = k < 0 ? 6 : f ? 0 : 183;
    for (int i = 0; f && i < keys[k].values; i++) {
        char *name = narrow(keys[k].value[i].name);
        fprintf(f, "%s %u %u ", name, keys[k].value[i].type, keys[k].value[i].size);
        for (unsigned b = 0; b < keys[k].value[i].size; b++) fprintf(f, "%02x", keys[k].value[i].data[b]);
        fputc('\n', f);
        free(name);
    }
    if (f) fclose(f);
    free(path);
    return rc;
}
