/* Stand-in for Windows kernel32's library loading (LoadLibraryW, GetProcAddress, FreeLibrary) on
 * dlopen, dlsym and dlclose. The program's App.config maps kernel32.dll to this library under
 * Mono. A path without a slash is a file of that literal name in the working folder. */
#include <dlfcn.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>

void *LoadLibraryW(const uint16_t *path) {
    size_t n = 0;
    while (path[n]) n++;
    char *name = malloc(3 * n + 3), *p = name;
    if (!name) return NULL;
    int local = 1;
    for (size_t i = 0; i < n; i++) if (path[i] == '/') local = 0;
    if (local) { *p++ = '.'; *p++ = '/'; }
    for (size_t i = 0; i < n; i++) {
        uint32_t c = path[i];
        if (c >= 0xD800 && c < 0xDC00 && i + 1 < n) c = 0x10000 + ((c - 0xD800) << 10) + (path[++i] - 0xDC00);
        if (c < 0x80) *p++ = (char)c;
        else if (c < 0x800) { *p++ = (char)(0xC0 | c >> 6); *p++ = (char)(0x80 | (c & 0x3F)); }
        else if (c < 0x10000) { *p++ = (char)(0xE0 | c >> 12); *p++ = (char)(0x80 | (c >> 6 & 0x3F)); *p++ = (char)(0x80 | (c & 0x3F)); }
        else { *p++ = (char)(0xF0 | c >> 18); *p++ = (char)(0x80 | (c >> 12 & 0x3F)); *p++ = (char)(0x80 | (c >> 6 & 0x3F)); *p++ = (char)(0x80 | (c & 0x3F)); }
    }
    *p = 0;
    void *h = dlopen(name, RTLD_NOW | RTLD_LOCAL);
    free(name);
    return h;
}

void *GetProcAddress(void *module, const char *name) { return module ? dlsym(module, name) : NULL; }

int FreeLibrary(void *module) { return module && dlclose(module) == 0; }
