/* Stand-in for the few Windows DLL functions that the parts call through Declare and DllImport
 * (kernel32, advapi32, user32). Mono maps those DLL names to this library (winapi.dllmap).
 * WINAPI_WINDOWS_DIR and WINAPI_SYSTEM_DIR point the folder look-ups at folders on this machine;
 * WINAPI_LOCKED_KEYS (e.g. "NUM,CAPS") stands in for the keyboard's lock-key toggle state and
 * WINAPI_HELD_KEYS for the lock keys held down. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <unistd.h>

static int fill_dir(char *buf, int size, const char *var, const char *fallback)
{
    const char *dir = getenv(var);
    if (dir == NULL || *dir == '\0') dir = fallback;
    int len = (int)strlen(dir);
    if (buf == NULL || size <= len) return len + 1;
    memcpy(buf, dir, len + 1);
    return len;
}

int GetWindowsDirectoryA(char *buf, int size) { return fill_dir(buf, size, "WINAPI_WINDOWS_DIR", "/tmp"); }
int GetSystemDirectoryA(char *buf, int size) { return fill_dir(buf, size, "WINAPI_SYSTEM_DIR", "/tmp"); }

void Sleep(int ms) { usleep((useconds_t)ms * 1000); }

int GetCurrentProcess(void) { return -1; }

int GetModuleHandleA(const char *name)
{
    return name == NULL || strncasecmp(name, "kernel32", 8) == 0 ? 1 : 0;
}

int GetProcAddress(int module, const char *name)
{
    return module != 0 && name != NULL && dlsym(RTLD_DEFAULT, name) != NULL ? 1 : 0;
}

/* A 64-bit process runs without WOW64. */
int IsWow64Process(int process, int *wow64)
{
    if (wow64 != NULL) *wow64 = 0;
    return 1;
}

short GetUserNameA(char *buf, short *size)
{
    const char *user = getenv("USER");
    if (user == NULL || *user == '\0') user = getlogin();
    if (user == NULL) user = "user";
    short len = (short)strlen(user) + 1;
    if (buf == NULL || *size < len) { *size = len; return 0; }
    memcpy(buf, user, len);
    *size = len;
    return 1;
}

int GetKeyState(int key)
{
    const char *locked = getenv("WINAPI_LOCKED_KEYS"), *held = getenv("WINAPI_HELD_KEYS");
    const char *name = key == 0x90 ? "NUM" : key == 0x14 ? "CAPS" : key == 0x91 ? "SCROLL" : NULL;
    int state = locked != NULL && name != NULL && strcasestr(locked, name) != NULL ? 1 : 0;
    /* A key held down sets the high bit of the SHORT result, which comes back sign-extended. */
    if (held != NULL && name != NULL && strcasestr(held, name) != NULL) state |= (short)0x8000;
    return state;
}

/* WritePrivateProfileString: a NULL key deletes the section, a NULL value deletes the key,
 * otherwise the key is replaced or added (with its section when that is missing). */
static int section_is(const char *line, const char *section)
{
    size_t n = strlen(section);
    while (*line == ' ' || *line == '\t') line++;
    return line[0] == '[' && strncasecmp(line + 1, section, n) == 0 && line[n + 1] == ']';
}

static int key_is(const char *line, const char *key)
{
    size_t n = strlen(key);
    while (*line == ' ' || *line == '\t') line++;
    if (strncasecmp(line, key, n) != 0) return 0;
    line += n;
    while (*line == ' ' || *line == '\t') line++;
    return *line == '=';
}

int WritePrivateProfileString(const char *section, const char *key, const char *value, const char *file)
{
    if (section == NULL || file == NULL) return 0;
    char **lines = NULL;
    size_t count = 0;
    FILE *in = fopen(file, "r");
    if (in != NULL) {
        char *line = NULL;
        size_t cap = 0;
        ssize_t got;
        while ((got = getline(&line, &cap, in)) >= 0) {
            while (got > 0 && (line[got - 1] == '\n' || line[got - 1] == '\r')) line[--got] = '\0';
            lines = realloc(lines, (count + 1) * sizeof *lines);
            lines[count++] = strdup(line);
        }
        free(line);
        fclose(in);
    }
    FILE *out = fopen(file, "w");
    if (out == NULL) return 0;
    int in_section = 0, seen_section = 0, written = 0;
    for (size_t i = 0; i < count; i++) {
        const char *line = lines[i];
        const char *trimmed = line + strspn(line, " \t");
        if (trimmed[0] == '[') {
            if (in_section && key != NULL && value != NULL && !written) {
                fprintf(out, "%s=%s\n", key, value);
                written = 1;
            }
            in_section = section_is(line, section);
            seen_section |= in_section;
        }
        if (in_section && key == NULL) continue;
        if (in_section && trimmed[0] != '[' && key_is(line, key)) {
            if (value != NULL && !written) fprintf(out, "%s=%s\n", key, value);
            written = 1;
            continue;
        }
        fprintf(out, "%s\n", line);
    }
    if (key != NULL && value != NULL && !written) {
        if (!seen_section) fprintf(out, "[%s]\n", section);
        fprintf(out, "%s=%s\n", key, value);
    }
    fclose(out);
    for (size_t i = 0; i < count; i++) free(lines[i]);
    free(lines);
    return 1;
}
