/* Stand-in for the few kernel32 and advapi32 functions that ActiveFile reaches through Declare:
   machine and user names, drive letters, and a registry kept as folders (keys) and files (REG_SZ
   values) under the folder that AF_REGISTRY names (no registry when it is unset).
   Mapped for ActiveFile.dll by the <dllmap> entries in ActiveFile.dll.config. */
#include <ctype.h>
#include <pwd.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <unistd.h>

#define ERROR_FILE_NOT_FOUND 2
#define ERROR_INVALID_HANDLE 6
#define ERROR_MORE_DATA 234
#define REG_SZ 1
#define MAX_KEYS 64

static char *keys[MAX_KEYS];

static int copy_name(const char *name, char *buf, int *size)
{
    int len = (int)strlen(name);
    if (len + 1 > *size) { *size = len + 1; return 0; }
    memcpy(buf, name, len + 1);
    *size = len;
    return 1;
}

int GetComputerNameA(char *buf, int *size)
{
    char name[256];
    if (gethostname(name, sizeof name) != 0) return 0;
    name[sizeof name - 1] = 0;
    return copy_name(name, buf, size);
}

int GetUserNameA(char *buf, int *size)
{
    struct passwd *pw = getpwuid(geteuid());
    if (!pw) return 0;
    int rc = copy_name(pw->pw_name, buf, size);
    if (rc) (*size)++; /* Windows counts the null here */
    return rc;
}

/* A drive is a folder named "X:" in the working folder. */
int GetLogicalDrives(void)
{
    int mask = 0;
    struct stat st;
    char drive[3] = "A:";
    for (int i = 0; i < 26; i++) {
        drive[0] = (char)('A' + i);
        int found = stat(drive, &st) == 0 && S_ISDIR(st.st_mode);
        drive[0] = (char)tolower(drive[0]);
        found = found || (stat(drive, &st) == 0 && S_ISDIR(st.st_mode));
        if (found) mask |= 1 << i;
    }
    return mask;
}

static const char *root_name(int hKey)
{
    switch ((unsigned)hKey) {
    case 0x80000000u: return "HKEY_CLASSES_ROOT";
    case 0x80000001u: return "HKEY_CURRENT_USER";
    case 0x80000002u: return "HKEY_LOCAL_MACHINE";
    case 0x80000003u: return "HKEY_USERS";
    }
    return NULL;
}

int RegOpenKeyExA(int hKey, const char *subKey, int options, int sam, int *result)
{
    const char *base = getenv("AF_REGISTRY");
    const char *root = root_name(hKey);
    struct stat st;
    (void)options; (void)sam;
    if (!base || !*base || !root) return ERROR_FILE_NOT_FOUND;
    size_t n = strlen(base) + strlen(root) + strlen(subKey ? subKey : "") + 3;
    char *path = malloc(n);
    snprintf(path, n, "%s/%s/%s", base, root, subKey ? subKey : "");
    for (char *p = path; *p; p++) if (*p == '\\') *p = '/';
    if (stat(path, &st) != 0 || !S_ISDIR(st.st_mode)) { free(path); return ERROR_FILE_NOT_FOUND; }
    for (int i = 1; i < MAX_KEYS; i++) {
        if (!keys[i]) { keys[i] = path; *result = i; return 0; }
    }
    free(path);
    return ERROR_FILE_NOT_FOUND;
}

int RegCloseKey(int hKey)
{
    if (hKey <= 0 || hKey >= MAX_KEYS || !keys[hKey]) return ERROR_INVALID_HANDLE;
    free(keys[hKey]);
    keys[hKey] = NULL;
    return 0;
}

/* Called with no buffer to learn the size, then with a buffer for the string. */
int RegQueryValueExA(int hKey, const char *name, int *reserved, int *type, char *data, int *cbData)
{
    (void)reserved;
    if (hKey <= 0 || hKey >= MAX_KEYS || !keys[hKey]) return ERROR_INVALID_HANDLE;
    size_t n = strlen(keys[hKey]) + strlen(name ? name : "") + 2;
    char *path = malloc(n);
    snprintf(path, n, "%s/%s", keys[hKey], name ? name : "");
    FILE *f = fopen(path, "rb");
    free(path);
    if (!f) return ERROR_FILE_NOT_FOUND;
    char value[4096];
    size_t len = fread(value, 1, sizeof value - 1, f);
    fclose(f);
    while (len > 0 && (value[len - 1] == '\n' || value[len - 1] == '\r')) len--;
    value[len] = 0;
    if (type) *type = REG_SZ;
    int need = (int)len + 1;
    if (data && *cbData < need) { *cbData = need; return ERROR_MORE_DATA; }
    if (data) memcpy(data, value, need);
    *cbData = need;
    return 0;
}
