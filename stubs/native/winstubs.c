/*
 * Build: gcc -shared -fPIC -O2 -o libwinstubs.so winstubs.c
 *
 * Stand-in for the Windows DLLs that the mod calls through `Declare` lines, so those lines stay
 * as written. Mono finds this library through the dllmap in App.dll.config (and Host.exe.config).
 *   Kernel32             GetPrivateProfileString, WritePrivateProfileString: real INI files.
 *   user32               GetAsyncKeyState, GetCursorPos: a stand-in keyboard and mouse whose state
 *                        the host stand-in sets through StubSetKeyState and StubSetCursorPos.
 *   winmm                mciSendStringA: plain stand-in of a sound device; it records the last
 *                        command and answers success, with no sound. (The mod declares its two
 *                        strings ByRef, which Mono refuses to marshal, and never calls it.)
 *   DismembermentASI.asi AddBoneDraw, RemoveBoneDraw: plain stand-in of another game plug-in; it
 *                        records which bones are drawn per ped and draws nothing.
 * Strings are char* (Mono marshals Ansi and Auto strings as UTF-8 on Linux). A VB Declare passes
 * a ByVal String as a VB ByRef string: Mono copies it back after the call, throws before the call
 * when it is Nothing, and fails on the copy back when it holds non-ASCII text; so no null string
 * arrives here, and the null and delete forms of the Windows INI calls are left out.
 */
#include <ctype.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define EXPORT __attribute__((visibility("default")))

/* ---------- Kernel32: INI files ---------- */

typedef struct {
    char **lines;
    int count;
} IniText;

static void ini_free(IniText *t)
{
    for (int i = 0; i < t->count; i++)
        free(t->lines[i]);
    free(t->lines);
    t->lines = NULL;
    t->count = 0;
}

/* Reads the file into lines without their line ends. Returns 0 when the file cannot be opened. */
static int ini_load(const char *file, IniText *t)
{
    t->lines = NULL;
    t->count = 0;
    FILE *f = fopen(file, "rb");
    if (!f)
        return 0;
    int cap = 0;
    char *line = NULL;
    size_t len = 0, size = 0;
    int c;
    for (;;) {
        c = fgetc(f);
        if (c == EOF || c == '\n') {
            if (c == EOF && len == 0)
                break;
            if (len > 0 && line[len - 1] == '\r')
                len--;
            char *copy = malloc(len + 1);
            memcpy(copy, line ? line : "", len);
            copy[len] = 0;
            if (t->count == cap) {
                cap = cap ? cap * 2 : 32;
                t->lines = realloc(t->lines, cap * sizeof(char *));
            }
            t->lines[t->count++] = copy;
            len = 0;
            if (c == EOF)
                break;
            continue;
        }
        if (len + 1 >= size) {
            size = size ? size * 2 : 128;
            line = realloc(line, size);
        }
        line[len++] = (char)c;
    }
    free(line);
    fclose(f);
    /* A UTF-8 byte order mark at the start is not part of the first line. */
    if (t->count > 0 && (unsigned char)t->lines[0][0] == 0xEF &&
        (unsigned char)t->lines[0][1] == 0xBB && (unsigned char)t->lines[0][2] == 0xBF)
        memmove(t->lines[0], t->lines[0] + 3, strlen(t->lines[0] + 3) + 1);
    return 1;
}

static int ini_save(const char *file, const IniText *t)
{
    FILE *f = fopen(file, "wb");
    if (!f)
        return 0;
    for (int i = 0; i < t->count; i++)
        fprintf(f, "%s\r\n", t->lines[i]);
    return fclose(f) == 0;
}

/* Trimmed span [*b, *e) of s[b..e). */
static void trim(const char *s, size_t *b, size_t *e)
{
    while (*b < *e && isspace((unsigned char)s[*b]))
        (*b)++;
    while (*e > *b && isspace((unsigned char)s[*e - 1]))
        (*e)--;
}

/* Case-insensitive compare of s[b..e) with the trimmed name. */
static int span_equals(const char *s, size_t b, size_t e, const char *name)
{
    size_t nb = 0, ne = strlen(name);
    trim(name, &nb, &ne);
    return e - b == ne - nb && strncasecmp(s + b, name + nb, e - b) == 0;
}

/* If the line is a section header, sets its trimmed name span and returns 1. */
static int section_of(const char *line, size_t *b, size_t *e)
{
    size_t lb = 0, le = strlen(line);
    trim(line, &lb, &le);
    if (lb >= le || line[lb] != '[')
        return 0;
    const char *close = strchr(line + lb, ']');
    if (!close)
        return 0;
    *b = lb + 1;
    *e = (size_t)(close - line);
    trim(line, b, e);
    return 1;
}

/* If the line is a key line, sets its key span and the value start and returns 1. */
static int key_of(const char *line, size_t *b, size_t *e, size_t *value)
{
    size_t lb = 0, le = strlen(line);
    trim(line, &lb, &le);
    if (lb >= le || line[lb] == ';' || line[lb] == '[')
        return 0;
    const char *eq = strchr(line + lb, '=');
    *b = lb;
    if (eq) {
        *e = (size_t)(eq - line);
        *value = *e + 1;
    } else {
        *e = le;
        *value = le;
    }
    trim(line, b, e);
    return 1;
}

/* Index of the section header line, or -1. */
static int find_section(const IniText *t, const char *section)
{
    size_t b, e;
    for (int i = 0; i < t->count; i++)
        if (section_of(t->lines[i], &b, &e) && span_equals(t->lines[i], b, e, section))
            return i;
    return -1;
}

/* Index of the key line inside the section that starts at line sec, or -1. */
static int find_key(const IniText *t, int sec, const char *key)
{
    size_t b, e, v;
    for (int i = sec + 1; i < t->count; i++) {
        if (section_of(t->lines[i], &b, &e))
            break;
        if (key_of(t->lines[i], &b, &e, &v) && span_equals(t->lines[i], b, e, key))
            return i;
    }
    return -1;
}

/* Copies src[0..n) into the caller's buffer of size chars, truncating; returns the length copied. */
static int copy_out(char *buffer, int size, const char *src, size_t n)
{
    if (!buffer || size <= 0)
        return 0;
    if (n > (size_t)(size - 1))
        n = (size_t)(size - 1);
    memcpy(buffer, src, n);
    buffer[n] = 0;
    return (int)n;
}

/*
 * Windows semantics: the value of key in section (names compared without case, surrounding blanks
 * and one pair of matching quotes dropped), else the default (trailing blanks dropped), copied into
 * the buffer and cut to size-1 chars; the length copied is returned.
 */
EXPORT int GetPrivateProfileString(const char *section, const char *key, const char *defaultValue,
                                   char *returnedString, int size, const char *fileName)
{
    if (!returnedString || size <= 0)
        return 0;
    returnedString[0] = 0;
    IniText t;
    int loaded = section && key && fileName && ini_load(fileName, &t);
    size_t b, e, v;

    if (loaded) {
        int sec = find_section(&t, section);
        int k = sec >= 0 ? find_key(&t, sec, key) : -1;
        if (k >= 0) {
            const char *line = t.lines[k];
            key_of(line, &b, &e, &v);
            size_t vb = v, ve = strlen(line);
            trim(line, &vb, &ve);
            if (ve - vb >= 2 && (line[vb] == '"' || line[vb] == '\'') && line[ve - 1] == line[vb]) {
                vb++;
                ve--;
            }
            int n = copy_out(returnedString, size, line + vb, ve - vb);
            ini_free(&t);
            return n;
        }
        ini_free(&t);
    }
    if (!defaultValue)
        defaultValue = "";
    size_t dn = strlen(defaultValue);
    while (dn > 0 && defaultValue[dn - 1] == ' ')
        dn--;
    return copy_out(returnedString, size, defaultValue, dn);
}

static void insert_line(IniText *t, int at, char *line)
{
    t->lines = realloc(t->lines, (t->count + 1) * sizeof(char *));
    memmove(t->lines + at + 1, t->lines + at, (t->count - at) * sizeof(char *));
    t->lines[at] = line;
    t->count++;
}

static char *join(const char *a, const char *sep, const char *c)
{
    char *s = malloc(strlen(a) + strlen(sep) + strlen(c) + 1);
    strcpy(s, a);
    strcat(s, sep);
    strcat(s, c);
    return s;
}

/*
 * Windows semantics: sets key=value in section, creating the file, the section (at the end) and
 * the key (after the section's last entry) as needed. Returns nonzero on success.
 */
EXPORT int WritePrivateProfileString(const char *section, const char *key, const char *value,
                                     const char *fileName)
{
    if (!section || !key || !value || !fileName)
        return 0;
    IniText t;
    ini_load(fileName, &t); /* a missing file reads as empty and is created by the save */
    int sec = find_section(&t, section);
    size_t b, e, v;
    if (sec < 0) {
        insert_line(&t, t.count, join("[", section, "]"));
        insert_line(&t, t.count, join(key, "=", value));
    } else {
        int k = find_key(&t, sec, key);
        if (k >= 0) {
            free(t.lines[k]);
            t.lines[k] = join(key, "=", value);
        } else {
            /* After the section's last entry. */
            int last = sec;
            for (int i = sec + 1; i < t.count && !section_of(t.lines[i], &b, &e); i++)
                if (key_of(t.lines[i], &b, &e, &v))
                    last = i;
            insert_line(&t, last + 1, join(key, "=", value));
        }
    }
    int ok = ini_save(fileName, &t);
    ini_free(&t);
    return ok;
}

/* ---------- user32: keyboard and mouse ---------- */

static volatile int key_down[256];
static volatile int key_pressed[256]; /* pressed since the last GetAsyncKeyState of that key */
static volatile int cursor_x, cursor_y;

/* Set by the host stand-in when it presses (down=1) or releases (down=0) a virtual key. */
EXPORT void StubSetKeyState(int vk, int down)
{
    if (vk < 0 || vk > 255)
        return;
    if (down && !key_down[vk])
        __atomic_store_n(&key_pressed[vk], 1, __ATOMIC_SEQ_CST);
    __atomic_store_n(&key_down[vk], down ? 1 : 0, __ATOMIC_SEQ_CST);
}

EXPORT void StubSetCursorPos(int x, int y)
{
    cursor_x = x;
    cursor_y = y;
}

static int held(int vk)
{
    return __atomic_load_n(&key_down[vk], __ATOMIC_SEQ_CST);
}

static int take_pressed(int vk)
{
    return __atomic_exchange_n(&key_pressed[vk], 0, __ATOMIC_SEQ_CST);
}

/*
 * Windows semantics: 0x8000 while the key is held, plus 0x0001 when it was pressed since the last
 * call. Shift, Control and Alt (16, 17, 18) also answer for their left and right keys.
 */
EXPORT int16_t GetAsyncKeyState(int vk)
{
    if (vk < 0 || vk > 255)
        return 0;
    int down = held(vk), pressed = take_pressed(vk);
    if (vk >= 16 && vk <= 18) {
        int left = 160 + (vk - 16) * 2, right = left + 1;
        down = down || held(left) || held(right);
        pressed = take_pressed(left) | take_pressed(right) | pressed;
    }
    return (int16_t)((down ? 0x8000 : 0) | (pressed ? 1 : 0));
}

typedef struct {
    int32_t x, y;
} POINT32;

EXPORT int GetCursorPos(POINT32 *point)
{
    if (!point)
        return 0;
    point->x = cursor_x;
    point->y = cursor_y;
    return 1;
}

/* ---------- winmm: plain stand-in of the MCI sound device ---------- */

static char mci_last[512];

/* The mod's Declare passes both strings ByRef, so they arrive as char**. */
EXPORT int mciSendStringA(char **command, char **returnString, int returnLength, int callback)
{
    (void)returnLength;
    (void)returnString;
    (void)callback;
    snprintf(mci_last, sizeof mci_last, "%s", command && *command ? *command : "");
    return 0;
}

/* ---------- DismembermentASI.asi: plain stand-in of another game plug-in ---------- */

typedef struct {
    int ped, bone, mode;
} BoneDraw;

static BoneDraw bone_draws[1024];
static int bone_draw_count;

EXPORT void AddBoneDraw(int ped, int bone, int mode)
{
    for (int i = 0; i < bone_draw_count; i++)
        if (bone_draws[i].ped == ped && bone_draws[i].bone == bone) {
            bone_draws[i].mode = mode;
            return;
        }
    if (bone_draw_count < (int)(sizeof bone_draws / sizeof bone_draws[0]))
        bone_draws[bone_draw_count++] = (BoneDraw){ped, bone, mode};
}

EXPORT void RemoveBoneDraw(int ped)
{
    int n = 0;
    for (int i = 0; i < bone_draw_count; i++)
        if (bone_draws[i].ped != ped)
            bone_draws[n++] = bone_draws[i];
    bone_draw_count = n;
}
