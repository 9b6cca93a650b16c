/*
 * Stand-in for Windows' advapi32.dll and shlwapi.dll, for running UninstallAddIns under Mono.
 * It holds only the registry functions that CRegistry calls at run time (RegCreateKeyExA,
 * RegEnumKeyExA, RegEnumValueA, RegDeleteValueA and SHDeleteKeyA) and works on Mono's own
 * registry store, so the program sees one registry:
 *   HKEY_CURRENT_USER   $HOME/.mono/registry/CurrentUser
 *   HKEY_LOCAL_MACHINE  $MONO_REGISTRY_PATH/LocalMachine (/etc/mono/registry when unset)
 * A key is a folder and its values are the <value> entries of values.xml in it. Names match
 * ignoring case, as on Windows; a key created here gets a lower-case folder, as Mono makes them.
 * Built as libadvapi32.so, with libshlwapi.so a link to the same file, so that SHDeleteKeyA
 * sees the handles that RegCreateKeyExA gave out.
 */
#define _XOPEN_SOURCE 700
#include <ctype.h>
#include <dirent.h>
#include <ftw.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/stat.h>

#define ERROR_SUCCESS 0
#define ERROR_FILE_NOT_FOUND 2
#define ERROR_ACCESS_DENIED 5
#define ERROR_OUTOFMEMORY 14
#define ERROR_MORE_DATA 234
#define ERROR_NO_MORE_ITEMS 259
#define HKEY_CURRENT_USER ((int)0x80000001)
#define HKEY_LOCAL_MACHINE ((int)0x80000002)
#define MAX_HANDLES 256

static char *open_keys[MAX_HANDLES];
static int open_count;

/* The folder of a root key or of a handle from RegCreateKeyExA, or NULL. */
static char *key_folder(int hKey, char *buf, size_t size)
{
    const char *env;
    if (hKey == HKEY_CURRENT_USER) {
        env = getenv("HOME");
        snprintf(buf, size, "%s/.mono/registry/CurrentUser", env ? env : "");
    } else if (hKey == HKEY_LOCAL_MACHINE) {
        env = getenv("MONO_REGISTRY_PATH");
        snprintf(buf, size, "%s/LocalMachine", env ? env : "/etc/mono/registry");
    } else if (hKey >= 1 && hKey <= open_count) {
        snprintf(buf, size, "%s", open_keys[hKey - 1]);
    } else {
        return NULL;
    }
    return buf;
}

/* Appends the entry of folder whose name equals name ignoring case; 0 when there is none. */
static int find_entry(char *folder, size_t size, const char *name)
{
    DIR *dir = opendir(folder);
    struct dirent *entry;
    int found = 0;
    if (!dir)
        return 0;
    while (!found && (entry = readdir(dir)) != NULL) {
        if (strcasecmp(entry->d_name, name) == 0) {
            size_t used = strlen(folder);
            snprintf(folder + used, size - used, "/%s", entry->d_name);
            found = 1;
        }
    }
    closedir(dir);
    return found;
}

/* Turns path (a key's folder) into the folder of its subkey; creates what is missing when
   created is not NULL, and sets *created when it made any part (then the last is new too). 0 on success. */
static int resolve(char *path, size_t size, const char *subKey, int *created)
{
    char part[1024];
    const char *p = subKey ? subKey : "";
    if (created) {
        char *s;
        for (s = path + 1; *s; s++)
            if (*s == '/') {
                *s = 0;
                mkdir(path, 0777);
                *s = '/';
            }
        mkdir(path, 0777);
        *created = 0;
    }
    while (*p) {
        size_t n = strcspn(p, "\\");
        if (n > 0 && n < sizeof part) {
            memcpy(part, p, n);
            part[n] = 0;
            if (!find_entry(path, size, part)) {
                size_t used = strlen(path), i;
                if (!created)
                    return ERROR_FILE_NOT_FOUND;
                for (i = 0; i < n; i++)
                    part[i] = (char)tolower((unsigned char)part[i]);
                snprintf(path + used, size - used, "/%s", part);
                if (mkdir(path, 0777) != 0)
                    return ERROR_ACCESS_DENIED;
                *created = 1;
            }
        }
        p += n;
        if (*p)
            p++;
    }
    return ERROR_SUCCESS;
}

static int copy_name(const char *name, char *buffer, int *length)
{
    int n = (int)strlen(name);
    if (n + 1 > *length)
        return ERROR_MORE_DATA;
    memcpy(buffer, name, n + 1);
    *length = n;
    return ERROR_SUCCESS;
}

int RegCreateKeyExA(int hKey, const char *lpSubKey, int Reserved, const char *lpClass, int dwOptions,
                    int samDesired, int lpSecurityAttributes, int *phkResult, int *lpdwDisposition)
{
    char path[4096];
    int created, result;
    if (!key_folder(hKey, path, sizeof path))
        return ERROR_FILE_NOT_FOUND;
    result = resolve(path, sizeof path, lpSubKey, &created);
    if (result != ERROR_SUCCESS)
        return result;
    if (open_count == MAX_HANDLES)
        return ERROR_OUTOFMEMORY;
    open_keys[open_count++] = strdup(path);
    *phkResult = open_count;
    *lpdwDisposition = created ? 1 : 2;
    return ERROR_SUCCESS;
}

static int by_name(const void *a, const void *b)
{
    return strcmp(*(char *const *)a, *(char *const *)b);
}

int RegEnumKeyExA(int hKey, int dwIndex, char *lpName, int *lpcbName, int lpReserved, char *lpClass,
                  int *lpcbClass, void *lpftLastWriteTime)
{
    char path[4096], *names[4096];
    int count = 0, i, result = ERROR_NO_MORE_ITEMS;
    DIR *dir;
    struct dirent *entry;
    if (!key_folder(hKey, path, sizeof path) || !(dir = opendir(path)))
        return ERROR_FILE_NOT_FOUND;
    while ((entry = readdir(dir)) != NULL && count < 4096) {
        struct stat st;
        char child[4352];
        snprintf(child, sizeof child, "%s/%s", path, entry->d_name);
        if (entry->d_name[0] != '.' && stat(child, &st) == 0 && S_ISDIR(st.st_mode))
            names[count++] = strdup(entry->d_name);
    }
    closedir(dir);
    qsort(names, count, sizeof names[0], by_name);
    if (dwIndex >= 0 && dwIndex < count)
        result = copy_name(names[dwIndex], lpName, lpcbName);
    for (i = 0; i < count; i++)
        free(names[i]);
    return result;
}

static int remove_entry(const char *path, const struct stat *st, int flag, struct FTW *ftw)
{
    return remove(path);
}

int SHDeleteKeyA(int hKey, const char *pszSubKey)
{
    char path[4096];
    if (!key_folder(hKey, path, sizeof path) || resolve(path, sizeof path, pszSubKey, NULL) != ERROR_SUCCESS)
        return ERROR_FILE_NOT_FOUND;
    return nftw(path, remove_entry, 16, FTW_DEPTH | FTW_PHYS) == 0 ? ERROR_SUCCESS : ERROR_ACCESS_DENIED;
}

/* Reads the key's values.xml; NULL when the key has none. */
static char *read_values(int hKey, char *file, size_t size)
{
    FILE *f;
    char *text;
    long length;
    if (!key_folder(hKey, file, size))
        return NULL;
    strncat(file, "/values.xml", size - strlen(file) - 1);
    if (!(f = fopen(file, "rb")))
        return NULL;
    fseek(f, 0, SEEK_END);
    length = ftell(f);
    fseek(f, 0, SEEK_SET);
    text = calloc(1, length + 1);
    if (text && fread(text, 1, length, f) != (size_t)length) {
        free(text);
        text = NULL;
    }
    fclose(f);
    return text;
}

/* Finds the next <value> element from *pos: sets its unescaped name and where it ends. */
static char *next_value(char *pos, char *name, size_t size, char **end)
{
    static const char *escapes[][2] = {{"&amp;", "&"}, {"&lt;", "<"}, {"&gt;", ">"}, {"&quot;", "\""}, {"&apos;", "'"}};
    char *start = strstr(pos, "<value "), *p, *close;
    size_t n = 0, i;
    if (!start || !(p = strstr(start, "name=\"")) || !(close = strchr(start, '>')))
        return NULL;
    for (p += 6; *p && *p != '"' && n + 1 < size; n++) {
        for (i = 0; i < 5 && strncmp(p, escapes[i][0], strlen(escapes[i][0])) != 0; i++)
            ;
        name[n] = i < 5 ? escapes[i][1][0] : *p;
        p += i < 5 ? strlen(escapes[i][0]) : 1;
    }
    name[n] = 0;
    if (close[-1] == '/')
        *end = close + 1;
    else if ((*end = strstr(close, "</value>")) != NULL)
        *end += 8;
    else
        return NULL;
    return start;
}

int RegEnumValueA(intptr_t hKey, int dwIndex, char *lpValueName, int *lpcValueName, intptr_t lpReserved,
                  intptr_t lpType, intptr_t lpData, intptr_t lpcbData)
{
    char file[4096], name[4096], *text = read_values((int)hKey, file, sizeof file), *pos = text, *end;
    int index = 0, result = ERROR_NO_MORE_ITEMS;
    while (pos && next_value(pos, name, sizeof name, &end)) {
        if (index++ == dwIndex) {
            result = copy_name(name, lpValueName, lpcValueName);
            break;
        }
        pos = end;
    }
    free(text);
    return result;
}

int RegDeleteValueA(int hKey, const char *lpValueName)
{
    char file[4096], name[4096], *text = read_values(hKey, file, sizeof file), *pos = text, *start, *end;
    int result = ERROR_FILE_NOT_FOUND;
    while (pos && (start = next_value(pos, name, sizeof name, &end)) != NULL) {
        if (strcasecmp(name, lpValueName) == 0) {
            FILE *f = fopen(file, "wb");
            if (*end == '\n')
                end++;
            result = f && fwrite(text, 1, start - text, f) == (size_t)(start - text) && fputs(end, f) >= 0
                ? ERROR_SUCCESS : ERROR_ACCESS_DENIED;
            if (f)
                fclose(f);
            break;
        }
        pos = end;
    }
    free(text);
    return result;
}
