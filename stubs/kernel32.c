/* Stand-in for Windows' kernel32 on Linux. It holds only the Toolhelp calls that
   src/获取进程详细信息.vb makes: CreateToolhelp32Snapshot, Module32First, Module32Next, CloseHandle.
   A snapshot lists each file that /proc/<pid>/maps maps with execute permission, the
   process's own executable first, as Windows lists the .exe first. The README's test command
   builds it as stubs/libkernel32.so and links kernel32.dll.so to it, so that both names in the
   Declares load this one library. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <unistd.h>

/* Windows' MODULEENTRY32 (Ansi), as the VB Structure declares it: 568 bytes on 64-bit. */
typedef struct {
    int32_t dwSize, th32ModuleID, th32ProcessID, GlblcntUsage, ProccntUsage;
    uint8_t *modBaseAddr;
    uint32_t modBaseSize;
    void *hModule;
    char szModule[256], szExePath[260];
} MODULEENTRY32;

typedef struct { char path[4096]; uint64_t lo, hi; int exec; } module;
typedef struct { int32_t pid, count, next; module *mods; } snapshot;

#define MAX_SNAPSHOTS 64
static snapshot *snapshots[MAX_SNAPSHOTS]; /* handle h is snapshots[h - 1] */

static snapshot *find(int32_t h) { return h > 0 && h <= MAX_SNAPSHOTS ? snapshots[h - 1] : NULL; }

int32_t CreateToolhelp32Snapshot(int32_t dwFlags, int32_t pid) {
    char name[64], exe[4096] = "", line[4200], path[4096], perms[8];
    unsigned long lo, hi;
    int h = 0, i;
    snprintf(name, sizeof name, "/proc/%d/exe", pid);
    readlink(name, exe, sizeof exe - 1);
    snprintf(name, sizeof name, "/proc/%d/maps", pid);
    FILE *f = fopen(name, "r");
    while (h < MAX_SNAPSHOTS && snapshots[h]) h++;
    if (!f || h == MAX_SNAPSHOTS) {
        if (f) fclose(f);
        return -1;
    }
    snapshot *s = calloc(1, sizeof *s);
    s->pid = pid;
    while (fgets(line, sizeof line, f)) {
        if (sscanf(line, "%lx-%lx %7s %*s %*s %*s %4095[^\n]", &lo, &hi, perms, path) < 4 || path[0] != '/')
            continue;
        for (i = 0; i < s->count && strcmp(s->mods[i].path, path); i++) {}
        if (i == s->count) {
            s->mods = realloc(s->mods, ++s->count * sizeof *s->mods);
            strcpy(s->mods[i].path, path);
            s->mods[i].lo = lo;
            s->mods[i].exec = 0;
        }
        s->mods[i].hi = hi; /* maps lists ascending addresses */
        s->mods[i].exec |= perms[2] == 'x';
    }
    fclose(f);
    for (i = 0; i < s->count; i++)
        if (!strcmp(s->mods[i].path, exe)) {
            module m = s->mods[i];
            memmove(s->mods + 1, s->mods, i * sizeof m);
            s->mods[0] = m;
            break;
        }
    snapshots[h] = s;
    return h + 1;
}

static int32_t fill(int32_t h, MODULEENTRY32 *e, int first) {
    snapshot *s = find(h);
    if (!s || e->dwSize != sizeof *e) return 0;
    if (first) s->next = 0;
    while (s->next < s->count && !s->mods[s->next].exec) s->next++;
    if (s->next == s->count) return 0;
    module *m = &s->mods[s->next++];
    e->th32ProcessID = s->pid;
    e->modBaseAddr = (uint8_t *)m->lo;
    e->modBaseSize = m->hi - m->lo;
    e->hModule = (void *)m->lo;
    snprintf(e->szModule, sizeof e->szModule, "%s", strrchr(m->path, '/') + 1);
    snprintf(e->szExePath, sizeof e->szExePath, "%s", m->path);
    return 1;
}

int32_t Module32First(int32_t h, MODULEENTRY32 *e) { return fill(h, e, 1); }

int32_t Module32Next(int32_t h, MODULEENTRY32 *e) { return fill(h, e, 0); }

int32_t CloseHandle(int32_t h) {
    snapshot *s = find(h);
    if (!s) return 0;
    free(s->mods);
    free(s);
    snapshots[h - 1] = NULL;
    return 1;
}
