/*
 * Stand-in for the Windows CE coredll, the device's system library. It is not the device: it
 * exports only the calls that the four programs make and does their work on this machine.
 * - power status from a Linux power-supply folder (DEVICE_POWER_SUPPLY, default /sys/class/power_supply)
 * - registry calls on Mono's own registry store, so Microsoft.Win32 and coredll see one registry
 * - FindWindow / SetWindowPos through Xlib, window longs kept per window
 * - named mutexes as lock files, KernelIoControl reboot, WNetCancelConnection2 on \network\<name>
 * Strings reach it as UTF-8: the programs' Declare statements marshal them as Ansi under Mono.
 */
#include <ctype.h>
#include <dirent.h>
#include <errno.h>
#include <fcntl.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/file.h>
#include <sys/stat.h>
#include <unistd.h>
#include <X11/Xlib.h>
#include <X11/Xutil.h>

#define ERROR_SUCCESS 0
#define ERROR_FILE_NOT_FOUND 2
#define ERROR_INVALID_HANDLE 6
#define ERROR_MORE_DATA 234
#define ERROR_ALREADY_EXISTS 183
#define ERROR_NOT_CONNECTED 2250

/* ---------------------------------------------------------------- power */

static int read_text(const char *path, char *buf, size_t len)
{
    FILE *f = fopen(path, "r");
    if (!f) return 0;
    size_t n = fread(buf, 1, len - 1, f);
    fclose(f);
    buf[n] = 0;
    while (n > 0 && isspace((unsigned char)buf[n - 1])) buf[--n] = 0;
    return 1;
}

int32_t GetSystemPowerStatusEx(uint8_t *status, int32_t fUpdate)
{
    (void)fUpdate;
    const char *folder = getenv("DEVICE_POWER_SUPPLY");
    if (!folder || !*folder) folder = "/sys/class/power_supply";
    DIR *d = opendir(folder);
    if (!d) return 0;
    int on_ac = 0, battery = -1;
    struct dirent *e;
    char path[4096], type[64], value[64];
    while ((e = readdir(d)) != NULL) {
        if (e->d_name[0] == '.') continue;
        snprintf(path, sizeof path, "%s/%s/type", folder, e->d_name);
        if (!read_text(path, type, sizeof type)) continue;
        if (strcmp(type, "Battery") == 0) {
            snprintf(path, sizeof path, "%s/%s/capacity", folder, e->d_name);
            if (read_text(path, value, sizeof value)) battery = atoi(value);
        } else {
            snprintf(path, sizeof path, "%s/%s/online", folder, e->d_name);
            if (read_text(path, value, sizeof value) && atoi(value) == 1) on_ac = 1;
        }
    }
    closedir(d);
    if (battery < 0) return 0;
    status[0] = (uint8_t)on_ac;            /* ACLineStatus */
    status[2] = (uint8_t)battery;          /* BatteryLifePercent */
    return 1;
}

/* ---------------------------------------------------------------- registry */

#define ROOT_HKCR ((int32_t)0x80000000)
#define ROOT_HKCU ((int32_t)0x80000001)
#define ROOT_HKLM ((int32_t)0x80000002)
#define ROOT_HKU  ((int32_t)0x80000003)
#define MAX_KEYS 256

static char *open_keys[MAX_KEYS];

static int root_dir(int32_t root, char *out, size_t len)
{
    const char *machine = getenv("MONO_REGISTRY_PATH");
    const char *home = getenv("HOME");
    if (!machine || !*machine) machine = "/etc/mono/registry";
    switch (root) {
    case ROOT_HKLM: snprintf(out, len, "%s/LocalMachine", machine); return 1;
    case ROOT_HKCR: snprintf(out, len, "%s/ClassesRoot", machine); return 1;
    case ROOT_HKU: snprintf(out, len, "%s/Users", machine); return 1;
    case ROOT_HKCU: snprintf(out, len, "%s/.mono/registry/CurrentUser", home ? home : "/root"); return 1;
    }
    return 0;
}

static const char *key_dir(int32_t h, char *buf, size_t len)
{
    if (root_dir(h, buf, len)) return buf;
    if (h > 0 && h <= MAX_KEYS && open_keys[h - 1]) return open_keys[h - 1];
    return NULL;
}

/* Mono keeps a key as a folder whose path is the lower-cased key name. */
static int sub_dir(int32_t h, const char *sub, char *out, size_t len)
{
    char base[4096];
    const char *dir = key_dir(h, base, sizeof base);
    if (!dir) return 0;
    size_t n = (size_t)snprintf(out, len, "%s/", dir);
    for (const char *p = sub ? sub : ""; *p && n < len - 1; p++)
        out[n++] = *p == '\\' ? '/' : (char)tolower((unsigned char)*p);
    out[n] = 0;
    while (n > 1 && out[n - 1] == '/') out[--n] = 0;
    return 1;
}

static int32_t new_handle(const char *dir)
{
    for (int i = 0; i < MAX_KEYS; i++)
        if (!open_keys[i]) { open_keys[i] = strdup(dir); return i + 1; }
    return 0;
}

static int mkdirs(char *path)
{
    for (char *p = path + 1; *p; p++)
        if (*p == '/') { *p = 0; mkdir(path, 0755); *p = '/'; }
    return mkdir(path, 0755) == 0 || errno == EEXIST;
}

int32_t RegOpenKeyExW(int32_t hKey, const char *sub, int32_t options, int32_t sam, int32_t *result)
{
    (void)options; (void)sam;
    char dir[4096];
    struct stat st;
    if (!sub_dir(hKey, sub, dir, sizeof dir)) return ERROR_INVALID_HANDLE;
    if (stat(dir, &st) != 0 || !S_ISDIR(st.st_mode)) return ERROR_FILE_NOT_FOUND;
    *result = new_handle(dir);
    return ERROR_SUCCESS;
}

int32_t RegCreateKeyExW(int32_t hKey, const char *sub, int32_t reserved, const char *cls, int32_t options,
                        int32_t sam, int32_t *security, int32_t *result, int32_t *disposition)
{
    (void)reserved; (void)cls; (void)options; (void)sam; (void)security;
    char dir[4096];
    struct stat st;
    if (!sub_dir(hKey, sub, dir, sizeof dir)) return ERROR_INVALID_HANDLE;
    int existed = stat(dir, &st) == 0 && S_ISDIR(st.st_mode);
    if (!existed && !mkdirs(dir)) return ERROR_FILE_NOT_FOUND;
    if (disposition) *disposition = existed ? 2 : 1;
    *result = new_handle(dir);
    return ERROR_SUCCESS;
}

int32_t RegCloseKey(int32_t hKey)
{
    char buf[4096];
    if (root_dir(hKey, buf, sizeof buf)) return ERROR_SUCCESS;
    if (hKey <= 0 || hKey > MAX_KEYS || !open_keys[hKey - 1]) return ERROR_INVALID_HANDLE;
    free(open_keys[hKey - 1]);
    open_keys[hKey - 1] = NULL;
    return ERROR_SUCCESS;
}

int32_t RegFlushKey(int32_t hKey)
{
    (void)hKey;
    return ERROR_SUCCESS;
}

/* values.xml as Mono writes it: <value name="x"\ntype="int">5</value>. A REG_SZ that was set
 * without its terminating NUL also carries unterminated="1", so that a query answers it as it was
 * set, as the device does. */
typedef struct { char *name, *type, *text; int unterminated; } value_t;
typedef struct { value_t *v; int n; } values_t;

static void unescape(char *s)
{
    static const char *ent[] = { "&lt;", "<", "&gt;", ">", "&quot;", "\"", "&apos;", "'", "&amp;", "&" };
    char *w = s;
    while (*s) {
        int done = 0;
        if (*s == '&')
            for (int i = 0; i < 10; i += 2)
                if (strncmp(s, ent[i], strlen(ent[i])) == 0) { *w++ = ent[i + 1][0]; s += strlen(ent[i]); done = 1; break; }
        if (!done) *w++ = *s++;
    }
    *w = 0;
}

static char *attribute(const char *tag, const char *end, const char *name)
{
    char pat[32];
    snprintf(pat, sizeof pat, "%s=\"", name);
    const char *p = strstr(tag, pat);
    if (!p || p > end) return NULL;
    p += strlen(pat);
    const char *q = strchr(p, '"');
    char *r = strndup(p, (size_t)(q - p));
    unescape(r);
    return r;
}

static void load_values(const char *dir, values_t *vals)
{
    char path[4200];
    vals->v = NULL; vals->n = 0;
    snprintf(path, sizeof path, "%s/values.xml", dir);
    FILE *f = fopen(path, "r");
    if (!f) return;
    fseek(f, 0, SEEK_END);
    long len = ftell(f);
    fseek(f, 0, SEEK_SET);
    char *xml = calloc(1, (size_t)len + 1);
    len = (long)fread(xml, 1, (size_t)len, f);
    fclose(f);
    for (char *p = strstr(xml, "<value "); p; p = strstr(p, "<value ")) {
        char *gt = strchr(p, '>');
        int empty = gt && gt[-1] == '/';   /* Mono writes an empty string as <value ... /> */
        char *close = !gt ? NULL : empty ? gt + 1 : strstr(gt, "</value>");
        if (!close) break;
        vals->v = realloc(vals->v, sizeof(value_t) * (size_t)(vals->n + 1));
        value_t *v = &vals->v[vals->n++];
        v->name = attribute(p, gt, "name");
        v->type = attribute(p, gt, "type");
        v->text = empty ? strdup("") : strndup(gt + 1, (size_t)(close - gt - 1));
        char *flag = attribute(p, gt, "unterminated");
        v->unterminated = flag != NULL;
        free(flag);
        if (!v->name) v->name = strdup("");
        if (!v->type) v->type = strdup("string");
        if (strcmp(v->type, "string-array") != 0) unescape(v->text);
        p = close;
    }
    free(xml);
}

static void free_values(values_t *vals)
{
    for (int i = 0; i < vals->n; i++) { free(vals->v[i].name); free(vals->v[i].type); free(vals->v[i].text); }
    free(vals->v);
}

static void put_escaped(FILE *f, const char *s)
{
    for (; *s; s++)
        switch (*s) {
        case '<': fputs("&lt;", f); break;
        case '>': fputs("&gt;", f); break;
        case '&': fputs("&amp;", f); break;
        case '"': fputs("&quot;", f); break;
        case '\'': fputs("&apos;", f); break;
        default: fputc(*s, f);
        }
}

static int save_values(const char *dir, values_t *vals)
{
    char path[4200], tmp[4300];
    snprintf(path, sizeof path, "%s/values.xml", dir);
    snprintf(tmp, sizeof tmp, "%s.%d", path, (int)getpid());
    FILE *f = fopen(tmp, "w");
    if (!f) return 0;
    fputs("<values>\n", f);
    for (int i = 0; i < vals->n; i++) {
        fputs("<value name=\"", f); put_escaped(f, vals->v[i].name);
        fprintf(f, "\"\ntype=\"%s\"%s>", vals->v[i].type, vals->v[i].unterminated ? " unterminated=\"1\"" : "");
        if (strcmp(vals->v[i].type, "string-array") == 0) fputs(vals->v[i].text, f);
        else put_escaped(f, vals->v[i].text);
        fputs("</value>\n", f);
    }
    fputs("</values>\n", f);
    fclose(f);
    return rename(tmp, path) == 0;
}

/* Value names match case-insensitively, as on the device. */
static value_t *find_value(values_t *vals, const char *name)
{
    for (int i = 0; i < vals->n; i++)
        if (strcasecmp(vals->v[i].name, name ? name : "") == 0) return &vals->v[i];
    return NULL;
}

static const char b64[] = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789+/";

static char *base64_encode(const uint8_t *data, int len)
{
    char *out = malloc((size_t)(len + 2) / 3 * 4 + 1), *w = out;
    for (int i = 0; i < len; i += 3) {
        uint32_t v = (uint32_t)data[i] << 16 | (i + 1 < len ? data[i + 1] << 8 : 0) | (i + 2 < len ? data[i + 2] : 0);
        *w++ = b64[v >> 18 & 63]; *w++ = b64[v >> 12 & 63];
        *w++ = i + 1 < len ? b64[v >> 6 & 63] : '=';
        *w++ = i + 2 < len ? b64[v & 63] : '=';
    }
    *w = 0;
    return out;
}

static int base64_decode(const char *s, uint8_t *out)
{
    int n = 0, bits = 0;
    uint32_t acc = 0;
    for (; *s; s++) {
        const char *p = strchr(b64, *s);
        if (!p || *s == '=') continue;
        acc = acc << 6 | (uint32_t)(p - b64);
        bits += 6;
        if (bits >= 8) { bits -= 8; if (out) out[n] = (uint8_t)(acc >> bits); n++; }
    }
    return n;
}

/* UTF-16LE (up to its NUL) to UTF-8 */
static char *utf16_to_utf8(const uint8_t *data, int bytes)
{
    char *out = malloc((size_t)bytes * 2 + 1), *w = out;
    for (int i = 0; i + 1 < bytes; i += 2) {
        uint32_t c = (uint32_t)(data[i] | data[i + 1] << 8);
        if (c == 0) break;
        if (c >= 0xD800 && c < 0xDC00 && i + 3 < bytes) {
            c = 0x10000 + ((c - 0xD800) << 10) + ((uint32_t)(data[i + 2] | data[i + 3] << 8) - 0xDC00);
            i += 2;
        }
        if (c < 0x80) *w++ = (char)c;
        else if (c < 0x800) { *w++ = (char)(0xC0 | c >> 6); *w++ = (char)(0x80 | (c & 63)); }
        else if (c < 0x10000) { *w++ = (char)(0xE0 | c >> 12); *w++ = (char)(0x80 | (c >> 6 & 63)); *w++ = (char)(0x80 | (c & 63)); }
        else { *w++ = (char)(0xF0 | c >> 18); *w++ = (char)(0x80 | (c >> 12 & 63)); *w++ = (char)(0x80 | (c >> 6 & 63)); *w++ = (char)(0x80 | (c & 63)); }
    }
    *w = 0;
    return out;
}

/* UTF-8 to UTF-16LE with its terminating NUL; returns the byte count */
static int utf8_to_utf16(const char *s, uint8_t *out)
{
    int n = 0;
    const unsigned char *p = (const unsigned char *)s;
    while (1) {
        uint32_t c = *p;
        if (c < 0x80) p++;
        else if (c < 0xE0) { c = (c & 31) << 6 | (p[1] & 63); p += 2; }
        else if (c < 0xF0) { c = (c & 15) << 12 | (p[1] & 63) << 6 | (p[2] & 63); p += 3; }
        else { c = (c & 7) << 18 | (p[1] & 63) << 12 | (p[2] & 63) << 6 | (p[3] & 63); p += 4; }
        if (c >= 0x10000) {
            uint32_t hi = 0xD800 + ((c - 0x10000) >> 10), lo = 0xDC00 + ((c - 0x10000) & 0x3FF);
            if (out) { out[n] = (uint8_t)hi; out[n + 1] = (uint8_t)(hi >> 8); out[n + 2] = (uint8_t)lo; out[n + 3] = (uint8_t)(lo >> 8); }
            n += 4;
        } else {
            if (out) { out[n] = (uint8_t)c; out[n + 1] = (uint8_t)(c >> 8); }
            n += 2;
        }
        if (c == 0) return n;
    }
}

int32_t RegQueryValueExW(int32_t hKey, const char *name, int32_t reserved, int32_t *type, uint8_t *data, int32_t *cb)
{
    (void)reserved;
    char buf[4096];
    const char *dir = key_dir(hKey, buf, sizeof buf);
    if (!dir) return ERROR_INVALID_HANDLE;
    values_t vals;
    load_values(dir, &vals);
    value_t *v = find_value(&vals, name);
    if (!v) { free_values(&vals); return ERROR_FILE_NOT_FOUND; }
    uint8_t *bytes;
    int size, kind;
    if (strcmp(v->type, "int") == 0) {
        int32_t n = (int32_t)strtol(v->text, NULL, 10);
        kind = 4; size = 4;
        bytes = malloc(4);
        memcpy(bytes, &n, 4);
    } else if (strcmp(v->type, "bytearray") == 0) {
        kind = 3; size = base64_decode(v->text, NULL);
        bytes = malloc((size_t)size + 1);
        base64_decode(v->text, bytes);
    } else {
        kind = strcmp(v->type, "expand") == 0 ? 2 : 1;
        size = utf8_to_utf16(v->text, NULL);
        bytes = malloc((size_t)size);
        utf8_to_utf16(v->text, bytes);
        if (v->unterminated) size -= 2;
    }
    free_values(&vals);
    int32_t rc = ERROR_SUCCESS;
    if (type) *type = kind;
    if (data) {
        if (!cb || *cb < size) rc = ERROR_MORE_DATA;
        else memcpy(data, bytes, (size_t)size);
    }
    if (cb) *cb = size;
    free(bytes);
    return rc;
}

int32_t RegSetValueExW(int32_t hKey, const char *name, int32_t reserved, int32_t type, const uint8_t *data, int32_t cb)
{
    (void)reserved;
    char buf[4096], number[16];
    const char *dir = key_dir(hKey, buf, sizeof buf);
    if (!dir) return ERROR_INVALID_HANDLE;
    char *text;
    const char *kind;
    int unterminated = 0;
    if (type == 4) {
        int32_t n = 0;
        if (data && cb >= 4) memcpy(&n, data, 4);
        snprintf(number, sizeof number, "%d", n);
        text = strdup(number); kind = "int";
    } else if (type == 3) {
        text = base64_encode(data, data ? cb : 0); kind = "bytearray";
    } else {
        text = utf16_to_utf8(data, data ? cb : 0); kind = type == 2 ? "expand" : "string";
        unterminated = cb < 2 || data[cb - 1] != 0 || data[cb - 2] != 0;
    }
    values_t vals;
    load_values(dir, &vals);
    value_t *v = find_value(&vals, name);
    if (!v) {
        vals.v = realloc(vals.v, sizeof(value_t) * (size_t)(vals.n + 1));
        v = &vals.v[vals.n++];
        v->name = strdup(name ? name : "");
    } else {
        free(v->type); free(v->text);
    }
    v->type = strdup(kind);
    v->text = text;
    v->unterminated = unterminated;
    int ok = save_values(dir, &vals);
    free_values(&vals);
    return ok ? ERROR_SUCCESS : ERROR_FILE_NOT_FOUND;
}

/* ---------------------------------------------------------------- windows */

static Display *display;

static Display *x_display(void)
{
    if (!display && getenv("DISPLAY")) display = XOpenDisplay(NULL);
    return display;
}

static Window find_named(Display *d, Window w, const char *title, int depth)
{
    char *name = NULL;
    if (depth > 0 && XFetchName(d, w, &name) && name) {
        int same = strcmp(name, title) == 0;
        XFree(name);
        if (same) return w;
    }
    Window root, parent, *children = NULL, found = 0;
    unsigned int n = 0;
    if (depth < 3 && XQueryTree(d, w, &root, &parent, &children, &n)) {
        for (unsigned int i = 0; i < n && !found; i++) found = find_named(d, children[i], title, depth + 1);
        if (children) XFree(children);
    }
    return found;
}

intptr_t FindWindow(intptr_t classname, const char *title)
{
    (void)classname;
    Display *d = x_display();
    if (!d || !title) return 0;
    return (intptr_t)find_named(d, DefaultRootWindow(d), title, 0);
}

int32_t SetWindowPos(intptr_t hwnd, int32_t after, int32_t x, int32_t y, int32_t cx, int32_t cy, int32_t flags)
{
    (void)after;
    Display *d = x_display();
    if (!d || !hwnd) return 0;
    XMoveResizeWindow(d, (Window)hwnd, x, y, (unsigned)(cx > 0 ? cx : 1), (unsigned)(cy > 0 ? cy : 1));
    if (flags & 0x40) XMapRaised(d, (Window)hwnd);
    else XRaiseWindow(d, (Window)hwnd);
    XFlush(d);
    return 1;
}

/* X has no call that names the window holding the pointer grab, so this answers no window. */
intptr_t GetCapture(void)
{
    return 0;
}

#define MAX_LONGS 64
static struct { intptr_t hwnd; int32_t index, value; } window_longs[MAX_LONGS];

int32_t GetWindowLong(intptr_t hwnd, int32_t index)
{
    for (int i = 0; i < MAX_LONGS; i++)
        if (window_longs[i].hwnd == hwnd && window_longs[i].index == index) return window_longs[i].value;
    return 0;
}

int32_t SetWindowLong(intptr_t hwnd, int32_t index, int32_t value)
{
    int slot = -1;
    for (int i = 0; i < MAX_LONGS && slot < 0; i++)
        if (window_longs[i].hwnd == hwnd && window_longs[i].index == index) slot = i;
    for (int i = 0; i < MAX_LONGS && slot < 0; i++)
        if (!window_longs[i].hwnd && !window_longs[i].index && !window_longs[i].value) slot = i;
    if (slot < 0) return 0;
    int32_t old = window_longs[slot].value;
    window_longs[slot].hwnd = hwnd; window_longs[slot].index = index; window_longs[slot].value = value;
    return old;
}

/* ---------------------------------------------------------------- system */

/* A named mutex is a lock file held while the process lives. */
intptr_t CreateMutexW(intptr_t attributes, int32_t owner, const char *name)
{
    (void)attributes; (void)owner;
    char path[4096];
    const char *tmp = getenv("TMPDIR");
    snprintf(path, sizeof path, "%s/coredll-mutex-%s", tmp && *tmp ? tmp : "/tmp", name ? name : "");
    int fd = open(path, O_RDWR | O_CREAT, 0644);
    /* errno is what the runtime keeps for Marshal.GetLastWin32Error. */
    if (fd < 0) { errno = ERROR_FILE_NOT_FOUND; return 0; }
    errno = flock(fd, LOCK_EX | LOCK_NB) == 0 ? 0 : ERROR_ALREADY_EXISTS;
    return fd + 1;
}

int32_t KernelIoControl(int32_t code, void *in, int32_t in_size, void *out, int32_t out_size, int32_t *returned)
{
    (void)in; (void)in_size; (void)out; (void)out_size; (void)returned;
    if ((uint32_t)code != 0x0101003C) return 0;
    fprintf(stderr, "reboot requested\n");
    return 1;
}

/* Drops the \network\<name> mapping that the OpenNETCF stand-in's MapDrive makes. */
int32_t WNetCancelConnection2(const char *name, int32_t flags, int32_t force)
{
    (void)flags; (void)force;
    char path[4096];
    struct stat st;
    snprintf(path, sizeof path, "/network/%s", name ? name : "");
    if (lstat(path, &st) != 0) return ERROR_NOT_CONNECTED;
    return unlink(path) == 0 ? ERROR_SUCCESS : ERROR_NOT_CONNECTED;
}
