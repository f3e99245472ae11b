/* Stand-in for advapi32's registry calls (RegOpenKeyExA, RegCreateKeyExA, RegQueryValueExA,
   RegSetValueExA, RegCloseKey) over plain files, loaded by Mono's dllmap in the DLL's place.
   A key is a folder under $ADVAPI32_REGISTRY (default $HOME/.advapi32-registry)/<hive>/<key path>;
   a value is a file in it holding its type in decimal, a newline, then its data. */
#include <errno.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>

#define ERROR_SUCCESS 0
#define ERROR_FILE_NOT_FOUND 2
#define ERROR_INVALID_HANDLE 6
#define ERROR_MORE_DATA 234
#define REG_SZ 1
#define REG_EXPAND_SZ 2
#define MAX_KEYS 256

static char *keys[MAX_KEYS];

static const char *hive(unsigned int h)
{
    switch (h) {
    case 0x80000000u: return "HKEY_CLASSES_ROOT";
    case 0x80000001u: return "HKEY_CURRENT_USER";
    case 0x80000002u: return "HKEY_LOCAL_MACHINE";
    case 0x80000003u: return "HKEY_USERS";
    }
    return NULL;
}

/* Folder of hKey joined with subKey, backslashes turned into slashes. */
static char *key_path(int hKey, const char *subKey)
{
    char base[4096];
    const char *name = hive((unsigned int)hKey);
    if (name) {
        const char *root = getenv("ADVAPI32_REGISTRY");
        if (root && *root)
            snprintf(base, sizeof base, "%s/%s", root, name);
        else
            snprintf(base, sizeof base, "%s/.advapi32-registry/%s", getenv("HOME") ? getenv("HOME") : ".", name);
    } else if (hKey > 0 && hKey <= MAX_KEYS && keys[hKey - 1]) {
        snprintf(base, sizeof base, "%s", keys[hKey - 1]);
    } else {
        return NULL;
    }
    size_t n = strlen(base) + 2 + (subKey ? strlen(subKey) : 0);
    char *p = malloc(n);
    snprintf(p, n, "%s/%s", base, subKey ? subKey : "");
    for (char *c = p; *c; c++)
        if (*c == '\\') *c = '/';
    return p;
}

static int new_handle(char *path, int *phkResult)
{
    for (int i = 0; i < MAX_KEYS; i++)
        if (!keys[i]) {
            keys[i] = path;
            *phkResult = i + 1;
            return ERROR_SUCCESS;
        }
    free(path);
    return ERROR_INVALID_HANDLE;
}

static char *value_path(int hKey, const char *name)
{
    if (hKey <= 0 || hKey > MAX_KEYS || !keys[hKey - 1]) return NULL;
    size_t n = strlen(keys[hKey - 1]) + 3 + (name ? strlen(name) : 0);
    char *p = malloc(n);
    snprintf(p, n, "%s/%s", keys[hKey - 1], name && *name ? name : "@");
    return p;
}

int RegOpenKeyExA(int hKey, const char *subKey, int options, int sam, int *phkResult)
{
    struct stat st;
    char *path = key_path(hKey, subKey);
    if (!path) return ERROR_INVALID_HANDLE;
    if (stat(path, &st) != 0 || !S_ISDIR(st.st_mode)) {
        free(path);
        return ERROR_FILE_NOT_FOUND;
    }
    return new_handle(path, phkResult);
}

int RegCreateKeyExA(int hKey, const char *subKey, int reserved, const char *cls, int options, int sam,
                    void *security, int *phkResult, int *disposition)
{
    struct stat st;
    char *path = key_path(hKey, subKey);
    if (!path) return ERROR_INVALID_HANDLE;
    int existed = stat(path, &st) == 0;
    for (char *c = path + 1; ; c++)
        if (*c == '/' || !*c) {
            char keep = *c;
            *c = 0;
            if (mkdir(path, 0755) != 0 && errno != EEXIST) {
                free(path);
                return ERROR_FILE_NOT_FOUND;
            }
            *c = keep;
            if (!keep) break;
        }
    if (disposition) *disposition = existed ? 2 : 1;
    return new_handle(path, phkResult);
}

int RegQueryValueExA(int hKey, const char *name, int reserved, int *type, char *data, int *cbData)
{
    char *path = value_path(hKey, name);
    if (!path) return ERROR_INVALID_HANDLE;
    FILE *f = fopen(path, "rb");
    free(path);
    if (!f) return ERROR_FILE_NOT_FOUND;
    int t = 0;
    if (fscanf(f, "%d", &t) != 1 || fgetc(f) != '\n') t = 0;
    char buf[65536];
    size_t n = fread(buf, 1, sizeof buf - 1, f);
    fclose(f);
    /* A string read back always ends with a NUL, as callers cut it at the first one. */
    if ((t == REG_SZ || t == REG_EXPAND_SZ) && (n == 0 || buf[n - 1] != 0)) buf[n++] = 0;
    if (type) *type = t;
    if (!cbData) return ERROR_SUCCESS;
    if (data && (size_t)*cbData < n) {
        *cbData = (int)n;
        return ERROR_MORE_DATA;
    }
    if (data) memcpy(data, buf, n);
    *cbData = (int)n;
    return ERROR_SUCCESS;
}

int RegSetValueExA(int hKey, const char *name, int reserved, int type, const char *data, int cbData)
{
    char *path = value_path(hKey, name);
    if (!path) return ERROR_INVALID_HANDLE;
    FILE *f = fopen(path, "wb");
    free(path);
    if (!f) return ERROR_FILE_NOT_FOUND;
    size_t n = cbData > 0 ? (size_t)cbData : 0;
    /* A string is kept up to its NUL, whatever byte count came with it. */
    if (type == REG_SZ || type == REG_EXPAND_SZ) n = strnlen(data, n) + 1;
    fprintf(f, "%d\n", type);
    fwrite(data, 1, n, f);
    fclose(f);
    return ERROR_SUCCESS;
}

int RegCloseKey(int hKey)
{
    if (hKey <= 0 || hKey > MAX_KEYS || !keys[hKey - 1]) return ERROR_INVALID_HANDLE;
    free(keys[hKey - 1]);
    keys[hKey - 1] = NULL;
    return ERROR_SUCCESS;
}
