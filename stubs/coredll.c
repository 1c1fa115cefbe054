/* Stand-in for the Windows Mobile 2003 SE device that SEVGA runs on, in place of its coredll.dll:
 * the registry functions the program calls, on keys kept in a text file that a person can edit
 * (named by SEVGA_REGISTRY; without it they live in memory only), and KernelIoControl, which on
 * the device would restart it and here records its code (in the file named by SEVGA_RESETS, else
 * on standard error). Preloaded into mono, it also makes uname report the release 4.21, the
 * version of Windows CE in WM2003SE. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/utsname.h>

#define ENTRIES 512
#define KEY_MARK -1 /* the type of the entry that says a key exists */

static struct entry {
    char key[260], name[128];
    int type, size;
    unsigned char data[1024];
} reg[ENTRIES];
static int count;
static char handles[64][260];
static const char *roots[] = {"HKCR", "HKCU", "HKLM", "HKU"};

static struct entry *add(const char *key, const char *name, int type) {
    struct entry *e = &reg[count < ENTRIES ? count++ : ENTRIES - 1];
    snprintf(e->key, sizeof e->key, "%s", key);
    snprintf(e->name, sizeof e->name, "%s", name);
    e->type = type;
    e->size = 0;
    return e;
}

/* Values are DWORDs (dword:) or text (sz:), UTF-8 in the file and UTF-16 in REG_SZ data, as the
 * program decodes it, ending in a null as on the device. */
static void load(void) {
    const char *p = getenv("SEVGA_REGISTRY");
    FILE *f = p ? fopen(p, "r") : NULL;
    char line[2200], key[260] = "", *v;
    if (!f) return;
    count = 0;
    while (fgets(line, sizeof line, f)) {
        line[strcspn(line, "\r\n")] = 0;
        if (line[0] == '[' && (v = strchr(line, ']'))) {
            *v = 0;
            snprintf(key, sizeof key, "%s", line + 1);
            add(key, "", KEY_MARK);
        } else if (line[0] != ';' && (v = strchr(line, '='))) {
            struct entry *e;
            *v++ = 0;
            if (!strncmp(v, "dword:", 6)) {
                unsigned int d = strtoul(v + 6, NULL, 0);
                e = add(key, line, 4);
                memcpy(e->data, &d, e->size = 4);
            } else if (!strncmp(v, "sz:", 3)) {
                unsigned char *s = (unsigned char *)v + 3;
                e = add(key, line, 1);
                while (*s && e->size < 1022) {
                    unsigned int c = *s++;
                    if (c >= 0xE0 && s[0] && s[1]) c = (c & 0x0F) << 12 | (*s++ & 0x3F) << 6, c |= *s++ & 0x3F;
                    else if (c >= 0xC0 && s[0]) c = (c & 0x1F) << 6 | (*s++ & 0x3F);
                    e->data[e->size++] = c & 0xFF;
                    e->data[e->size++] = c >> 8;
                }
                e->data[e->size] = e->data[e->size + 1] = 0, e->size += 2;
            }
        }
    }
    fclose(f);
}

static void save(void) {
    const char *p = getenv("SEVGA_REGISTRY");
    FILE *f = p ? fopen(p, "w") : NULL;
    if (!f) return;
    for (int k = 0; k < count; k++) {
        if (reg[k].type != KEY_MARK) continue;
        fprintf(f, "[%s]\n", reg[k].key);
        for (int i = 0; i < count; i++) {
            struct entry *e = &reg[i];
            if (e->type == KEY_MARK || strcasecmp(e->key, reg[k].key)) continue;
            fprintf(f, "%s=", e->name);
            if (e->type == 4 && e->size == 4) {
                fprintf(f, "dword:%u\n", *(unsigned int *)e->data);
            } else {
                fputs("sz:", f);
                for (int j = 0; j + 1 < e->size; j += 2) {
                    unsigned int c = e->data[j] | e->data[j + 1] << 8;
                    if (!c) break;
                    if (c < 0x80) fputc(c, f);
                    else if (c < 0x800) fprintf(f, "%c%c", 0xC0 | c >> 6, 0x80 | (c & 0x3F));
                    else fprintf(f, "%c%c%c", 0xE0 | c >> 12, 0x80 | (c >> 6 & 0x3F), 0x80 | (c & 0x3F));
                }
                fputc('\n', f);
            }
        }
    }
    fclose(f);
}

/* The full path of a subkey of a root key or of an open key, as "HKLM\Drivers\Display". */
static int path(int h, const char *sub, char *out) {
    const char *base;
    if ((unsigned int)h >= 0x80000000u && (unsigned int)h <= 0x80000003u) base = roots[h & 3];
    else if (h >= 1 && h <= 64 && handles[h - 1][0]) base = handles[h - 1];
    else return 0;
    snprintf(out, 260, sub && *sub ? "%s\\%s" : "%s", base, sub);
    return 1;
}

static int exists(const char *p) {
    size_t n = strlen(p);
    if (!strchr(p, '\\')) return 1; /* a root key */
    for (int i = 0; i < count; i++)
        if (!strncasecmp(reg[i].key, p, n) && (reg[i].key[n] == 0 || reg[i].key[n] == '\\')) return 1;
    return 0;
}

static struct entry *value(int h, const char *name) {
    if (h < 1 || h > 64 || !handles[h - 1][0]) return NULL;
    for (int i = 0; i < count; i++)
        if (reg[i].type != KEY_MARK && !strcasecmp(reg[i].key, handles[h - 1]) && !strcasecmp(reg[i].name, name ? name : ""))
            return &reg[i];
    return NULL;
}

static int open_handle(const char *p, int *result) {
    for (int i = 0; i < 64; i++)
        if (!handles[i][0]) {
            snprintf(handles[i], sizeof handles[i], "%s", p);
            *result = i + 1;
            return 0;
        }
    return 4; /* ERROR_TOO_MANY_OPEN_FILES */
}

int RegOpenKeyEx(int key, const char *sub, int options, int access, int *result) {
    char p[260];
    load();
    if (!path(key, sub, p) || !exists(p)) return 2; /* ERROR_FILE_NOT_FOUND */
    return open_handle(p, result);
}

int RegCreateKeyEx(int key, const char *sub, int reserved, const char *cls, int options, int access,
                   int *security, int *result, int *disposition) {
    char p[260];
    load();
    if (!path(key, sub, p)) return 6; /* ERROR_INVALID_HANDLE */
    *disposition = exists(p) ? 2 : 1;  /* REG_OPENED_EXISTING_KEY, REG_CREATED_NEW_KEY */
    if (*disposition == 1) {
        add(p, "", KEY_MARK);
        save();
    }
    return open_handle(p, result);
}

int RegCloseKey(int key) {
    if (key < 1 || key > 64 || !handles[key - 1][0]) return 6;
    handles[key - 1][0] = 0;
    return 0;
}

int RegQueryValueEx(int key, const char *name, int reserved, int *type, unsigned char *data, int *size) {
    struct entry *e;
    load();
    if (!(e = value(key, name))) return 2;
    if (type) *type = e->type;
    if (data && *size < e->size) {
        *size = e->size;
        return 234; /* ERROR_MORE_DATA */
    }
    if (data) memcpy(data, e->data, e->size);
    *size = e->size;
    return 0;
}

int RegSetValueEx(int key, const char *name, int reserved, int type, const unsigned char *data, int size) {
    struct entry *e;
    load();
    if (key < 1 || key > 64 || !handles[key - 1][0] || size < 0 || size > 1024) return 87; /* ERROR_INVALID_PARAMETER */
    if (!(e = value(key, name))) e = add(handles[key - 1], name ? name : "", type);
    e->type = type;
    memcpy(e->data, data, e->size = size);
    save();
    return 0;
}

int KernelIoControl(int code, void *in, int in_size, void *out, int out_size, int *returned) {
    const char *p = getenv("SEVGA_RESETS");
    FILE *f = p ? fopen(p, "a") : NULL;
    fprintf(f ? f : stderr, "KernelIoControl %#010x\n", code);
    if (f) fclose(f);
    return 1;
}

int uname(struct utsname *u) {
    int (*real)(struct utsname *) = (int (*)(struct utsname *))dlsym(RTLD_NEXT, "uname");
    int r = real(u);
    strcpy(u->release, "4.21");
    return r;
}
