/* Stand-in for the ANSI registry entry points of advapi32.dll that 002_Addr50's Registry.vb
   declares, which can't be had off Windows. Keys are folders and values are files (a 4-byte type,
   then the data) under the folder that ADVAPI32_ROOT names ($HOME/.advapi32 when unset). Names
   are matched without regard to case, as in the Windows registry. */
#include <dirent.h>
#include <limits.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/stat.h>
#include <unistd.h>

#define ERROR_SUCCESS 0
#define ERROR_FILE_NOT_FOUND 2
#define ERROR_ACCESS_DENIED 5
#define ERROR_INVALID_HANDLE 6
#define ERROR_MORE_DATA 234
#define ERROR_NO_MORE_ITEMS 259
#define MAX_HANDLES 256

static char *handles[MAX_HANDLES];

/* The folder of a predefined root or of an open handle; NULL for an unknown handle. */
static const char *key_path(int hKey, char *buf)
{
    const char *root = getenv("ADVAPI32_ROOT"), *hive;
    switch ((unsigned int)hKey) {
    case 0x80000000u: hive = "HKEY_CLASSES_ROOT"; break;
    case 0x80000001u: hive = "HKEY_CURRENT_USER"; break;
    case 0x80000002u: hive = "HKEY_LOCAL_MACHINE"; break;
    default:
        return hKey > 0 && hKey <= MAX_HANDLES ? handles[hKey - 1] : NULL;
    }
    if (root && *root)
        snprintf(buf, PATH_MAX, "%s/%s", root, hive);
    else
        snprintf(buf, PATH_MAX, "%s/.advapi32/%s", getenv("HOME") ? getenv("HOME") : ".", hive);
    return buf;
}

/* Appends one name to dir, taking the spelling already on disk when one matches. */
static void join(char *dir, const char *name, size_t len)
{
    char want[PATH_MAX];
    DIR *d;
    struct dirent *e;
    snprintf(want, sizeof want, "%.*s", (int)len, name);
    if ((d = opendir(dir)) != NULL) {
        while ((e = readdir(d)) != NULL)
            if (strcasecmp(e->d_name, want) == 0) {
                strcpy(want, e->d_name);
                break;
            }
        closedir(d);
    }
    strncat(dir, "/", PATH_MAX - strlen(dir) - 1);
    strncat(dir, want, PATH_MAX - strlen(dir) - 1);
}

/* Resolves a backslash-separated sub key under hKey; with create, makes the missing folders and
   tells whether the last one already existed. */
static int resolve(int hKey, const char *sub, int create, char *out, int *existed)
{
    char base[PATH_MAX];
    const char *p = key_path(hKey, base), *end;
    char *dir;
    struct stat st;
    if (!p)
        return ERROR_INVALID_HANDLE;
    strcpy(out, p);
    for (dir = out + 1; create && *dir; dir++)
        if (*dir == '/') {
            *dir = '\0';
            mkdir(out, 0755);
            *dir = '/';
        }
    if (create)
        mkdir(out, 0755);
    if (existed)
        *existed = 1;
    for (; sub && *sub; sub = *end ? end + 1 : end) {
        end = strchr(sub, '\\');
        if (!end)
            end = sub + strlen(sub);
        if (end == sub)
            continue;
        join(out, sub, end - sub);
        if (stat(out, &st) == 0 && S_ISDIR(st.st_mode))
            continue;
        if (!create)
            return ERROR_FILE_NOT_FOUND;
        if (existed)
            *existed = 0;
        if (mkdir(out, 0755) != 0)
            return ERROR_ACCESS_DENIED;
    }
    return stat(out, &st) == 0 && S_ISDIR(st.st_mode) ? ERROR_SUCCESS : ERROR_FILE_NOT_FOUND;
}

static int new_handle(const char *path, int *phkResult)
{
    int i;
    for (i = 0; i < MAX_HANDLES; i++)
        if (!handles[i]) {
            handles[i] = strdup(path);
            *phkResult = i + 1;
            return ERROR_SUCCESS;
        }
    return ERROR_ACCESS_DENIED;
}

/* The file of a value; the default value (no name) is "@". */
static int value_path(int hKey, const char *name, char *out)
{
    char base[PATH_MAX];
    const char *p = key_path(hKey, base);
    if (!p)
        return ERROR_INVALID_HANDLE;
    strcpy(out, p);
    join(out, name && *name ? name : "@", strlen(name && *name ? name : "@"));
    return ERROR_SUCCESS;
}

int RegOpenKeyExA(int hKey, const char *lpSubKey, int ulOptions, int samDesired, int *phkResult)
{
    char path[PATH_MAX];
    int rc = resolve(hKey, lpSubKey, 0, path, NULL);
    return rc == ERROR_SUCCESS ? new_handle(path, phkResult) : rc;
}

int RegCreateKeyExA(int hKey, const char *lpSubKey, int Reserved, int lpClass, int dwOptions,
                    int samDesired, int lpSecurityAttributes, int *phkResult, int *lpdwDisposition)
{
    char path[PATH_MAX];
    int existed, rc = resolve(hKey, lpSubKey, 1, path, &existed);
    if (rc != ERROR_SUCCESS)
        return rc;
    if (lpdwDisposition)
        *lpdwDisposition = existed ? 2 : 1; /* REG_OPENED_EXISTING_KEY : REG_CREATED_NEW_KEY */
    return new_handle(path, phkResult);
}

int RegCloseKey(int hKey)
{
    if (hKey > 0 && hKey <= MAX_HANDLES && handles[hKey - 1]) {
        free(handles[hKey - 1]);
        handles[hKey - 1] = NULL;
        return ERROR_SUCCESS;
    }
    return (unsigned int)hKey >= 0x80000000u && (unsigned int)hKey <= 0x80000002u ? ERROR_SUCCESS : ERROR_INVALID_HANDLE;
}

int RegSetValueExA(int hKey, const char *lpValueName, int Reserved, int dwType, const void *lpData, int cbData)
{
    char path[PATH_MAX];
    FILE *f;
    int rc = value_path(hKey, lpValueName, path);
    if (rc != ERROR_SUCCESS)
        return rc;
    if ((f = fopen(path, "wb")) == NULL)
        return ERROR_ACCESS_DENIED;
    fwrite(&dwType, 4, 1, f);
    if (cbData > 0)
        fwrite(lpData, 1, cbData, f);
    fclose(f);
    return ERROR_SUCCESS;
}

int RegQueryValueExA(int hKey, const char *lpValueName, int lpReserved, int *lpType, char *lpData, int *lpcbData)
{
    char path[PATH_MAX];
    FILE *f;
    int type = 0, size, rc = value_path(hKey, lpValueName, path);
    if (rc != ERROR_SUCCESS)
        return rc;
    if ((f = fopen(path, "rb")) == NULL)
        return ERROR_FILE_NOT_FOUND;
    fseek(f, 0, SEEK_END);
    size = (int)ftell(f) - 4;
    fseek(f, 0, SEEK_SET);
    if (fread(&type, 4, 1, f) != 1)
        size = 0;
    if (lpType)
        *lpType = type;
    if (lpData && lpcbData && *lpcbData < size)
        rc = ERROR_MORE_DATA;
    else if (lpData && size > 0 && fread(lpData, 1, size, f) != (size_t)size)
        rc = ERROR_ACCESS_DENIED;
    if (lpcbData)
        *lpcbData = size;
    fclose(f);
    return rc;
}

int RegDeleteValueA(int hKey, const char *lpValueName)
{
    char path[PATH_MAX];
    struct stat st;
    int rc = value_path(hKey, lpValueName, path);
    if (rc != ERROR_SUCCESS)
        return rc;
    if (stat(path, &st) != 0 || S_ISDIR(st.st_mode))
        return ERROR_FILE_NOT_FOUND;
    return unlink(path) == 0 ? ERROR_SUCCESS : ERROR_ACCESS_DENIED;
}

/* Deletes a key with its values; a key that still has subkeys is refused. */
int RegDeleteKeyA(int hKey, const char *lpSubKey)
{
    char path[PATH_MAX], file[PATH_MAX * 2];
    struct dirent *e;
    struct stat st;
    DIR *d;
    int rc = resolve(hKey, lpSubKey, 0, path, NULL);
    if (rc != ERROR_SUCCESS)
        return rc;
    if ((d = opendir(path)) == NULL)
        return ERROR_FILE_NOT_FOUND;
    while ((e = readdir(d)) != NULL) {
        snprintf(file, sizeof file, "%s/%s", path, e->d_name);
        if (strcmp(e->d_name, ".") && strcmp(e->d_name, "..") && stat(file, &st) == 0 && S_ISDIR(st.st_mode)) {
            closedir(d);
            return ERROR_ACCESS_DENIED;
        }
    }
    rewinddir(d);
    while ((e = readdir(d)) != NULL) {
        snprintf(file, sizeof file, "%s/%s", path, e->d_name);
        if (strcmp(e->d_name, ".") && strcmp(e->d_name, ".."))
            unlink(file);
    }
    closedir(d);
    return rmdir(path) == 0 ? ERROR_SUCCESS : ERROR_ACCESS_DENIED;
}

static int by_name(const void *a, const void *b)
{
    return strcasecmp(*(char *const *)a, *(char *const *)b);
}

/* Gives the name of the dwIndex-th subkey, in name order. */
int RegEnumKeyA(int hKey, int dwIndex, char *lpName, int cbName)
{
    char base[PATH_MAX], file[PATH_MAX * 2], *names[1024];
    const char *path = key_path(hKey, base);
    struct dirent *e;
    struct stat st;
    int n = 0, i, rc = ERROR_NO_MORE_ITEMS;
    DIR *d;
    if (!path)
        return ERROR_INVALID_HANDLE;
    if ((d = opendir(path)) == NULL)
        return ERROR_FILE_NOT_FOUND;
    while ((e = readdir(d)) != NULL && n < 1024) {
        snprintf(file, sizeof file, "%s/%s", path, e->d_name);
        if (strcmp(e->d_name, ".") && strcmp(e->d_name, "..") && stat(file, &st) == 0 && S_ISDIR(st.st_mode))
            names[n++] = strdup(e->d_name);
    }
    closedir(d);
    qsort(names, n, sizeof *names, by_name);
    if (dwIndex >= 0 && dwIndex < n) {
        if ((int)strlen(names[dwIndex]) + 1 > cbName)
            rc = ERROR_MORE_DATA;
        else {
            strcpy(lpName, names[dwIndex]);
            rc = ERROR_SUCCESS;
        }
    }
    for (i = 0; i < n; i++)
        free(names[i]);
    return rc;
}
