/* Stand-in for the ANSI registry entry points of advapi32.dll that 002_Addr50's Registry.vb
   declares, which can't be had off Windows. Keys are folders and values are files (a 4-byte type,
   then the data) under the folder that ADVAPI32_ROOT names ($HOME/.advapi32 when unset). Names
   are matched without regard to case, as in the Windows registry. Mono hands an ANSI string over as
   UTF-8, so strings are stored as the Windows-1252 bytes of their chars and every byte read back
   reaches the caller as the UTF-8 of its Windows-1252 char, the one whose Asc is that byte. */
#include <dirent.h>
#include <limits.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/stat.h>
#include <unistd.h>

#define REG_SZ 1
#define REG_EXPAND_SZ 2
#define ERROR_SUCCESS 0
#define ERROR_FILE_NOT_FOUND 2
#define ERROR_ACCESS_DENIED 5
#define ERROR_INVALID_HANDLE 6
#define ERROR_MORE_DATA 234
#define ERROR_NO_MORE_ITEMS 259
#define MAX_HANDLES 256

static char *handles[MAX_HANDLES];

/* The chars of the bytes 0x80-0x9F in Windows-1252; every other byte is the char of its own number. */
static const unsigned short cp1252[32] = {
    0x20AC, 0x0081, 0x201A, 0x0192, 0x201E, 0x2026, 0x2020, 0x2021, 0x02C6, 0x2030, 0x0160, 0x2039, 0x0152, 0x008D, 0x017D, 0x008F,
    0x0090, 0x2018, 0x2019, 0x201C, 0x201D, 0x2022, 0x2013, 0x2014, 0x02DC, 0x2122, 0x0161, 0x203A, 0x0153, 0x009D, 0x017E, 0x0178};

/* Writes the UTF-8 of byte b's Windows-1252 char to out and gives its length. */
static int ansi_to_utf8(unsigned char b, char *out)
{
    unsigned int c = b >= 0x80 && b < 0xA0 ? cp1252[b - 0x80] : b;
    if (c < 0x80) {
        out[0] = (char)c;
        return 1;
    }
    if (c < 0x800) {
        out[0] = (char)(0xC0 | c >> 6);
        out[1] = (char)(0x80 | (c & 0x3F));
        return 2;
    }
    out[0] = (char)(0xE0 | c >> 12);
    out[1] = (char)(0x80 | (c >> 6 & 0x3F));
    out[2] = (char)(0x80 | (c & 0x3F));
    return 3;
}

/* Reads one UTF-8 char at *p, moving past it, and gives its Windows-1252 byte ('?' where there is none). */
static unsigned char utf8_to_ansi(const unsigned char **p)
{
    unsigned int c = *(*p)++;
    int more = c >= 0xF0 ? 3 : c >= 0xE0 ? 2 : c >= 0xC0 ? 1 : 0, i;
    if (more)
        c &= 0x3F >> more;
    for (; more > 0 && (**p & 0xC0) == 0x80; more--)
        c = c << 6 | (*(*p)++ & 0x3F);
    if (c < 0x80 || (c >= 0xA0 && c < 0x100))
        return (unsigned char)c;
    for (i = 0; i < 32; i++)
        if (cp1252[i] == c)
            return (unsigned char)(0x80 + i);
    return '?';
}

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

int RegSetValueExA(int hKey, const char *lpValueName, int Reserved, int dwType, void *lpData, int cbData)
{
    char path[PATH_MAX];
    unsigned char *ansi = NULL, *text = lpData;
    const unsigned char *p = text;
    FILE *f;
    int i, rc = value_path(hKey, lpValueName, path);
    if (rc != ERROR_SUCCESS)
        return rc;
    if ((dwType == REG_SZ || dwType == REG_EXPAND_SZ) && cbData > 0) {
        /* cbData counts UTF-16 chars; a UTF-8 char of four bytes is two of them, each a '?'. */
        ansi = malloc(cbData);
        for (i = 0; i < cbData; i++) {
            if (*p >= 0xF0 && i + 1 < cbData)
                ansi[i++] = '?';
            ansi[i] = utf8_to_ansi(&p);
        }
        /* Mono reads the string back from the first cbData bytes: a char cut there is blanked. */
        for (i = cbData; i > 0 && (text[i] & 0xC0) == 0x80; i--)
            ;
        memset(text + i, 0, cbData - i);
        lpData = ansi;
    }
    if ((f = fopen(path, "wb")) == NULL) {
        free(ansi);
        return ERROR_ACCESS_DENIED;
    }
    fwrite(&dwType, 4, 1, f);
    if (cbData > 0)
        fwrite(lpData, 1, cbData, f);
    fclose(f);
    free(ansi);
    return ERROR_SUCCESS;
}

int RegQueryValueExA(int hKey, const char *lpValueName, int lpReserved, int *lpType, char *lpData, int *lpcbData)
{
    char path[PATH_MAX], utf8[3];
    unsigned char *stored;
    FILE *f;
    int type = 0, size, written = 0, i, len, rc = value_path(hKey, lpValueName, path);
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
    /* The stored bytes go out as UTF-8 within the *lpcbData bytes given; their count comes back. */
    if (lpData && size > 0) {
        stored = malloc(size);
        if (fread(stored, 1, size, f) != (size_t)size)
            rc = ERROR_ACCESS_DENIED;
        for (i = 0; rc == ERROR_SUCCESS && i < size; i++) {
            len = ansi_to_utf8(stored[i], utf8);
            if (!lpcbData || written + len > *lpcbData)
                rc = ERROR_MORE_DATA;
            else {
                memcpy(lpData + written, utf8, len);
                written += len;
            }
        }
        free(stored);
    }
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
