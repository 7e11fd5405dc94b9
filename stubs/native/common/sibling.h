/* Shared by the 017 stand-ins (ProntoHelpers, btdrt, xaudio): finds a function of another stand-in
 * library that lies beside this one in bin/ (lib<dll>.so), so that e.g. ProntoHelpers can use the
 * coredll stand-in's events and window messages. Answers NULL when the library or function is absent. */
#ifndef SIBLING_H
#define SIBLING_H
#ifndef _GNU_SOURCE
#define _GNU_SOURCE
#endif
#include <dlfcn.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

__attribute__((unused)) static void *sibling(const char *dll, const char *fn)
{
    Dl_info info;
    char path[4096];
    if (!dladdr((void *)sibling, &info) || !info.dli_fname) return NULL;
    const char *slash = strrchr(info.dli_fname, '/');
    int n = slash ? (int)(slash - info.dli_fname) : 1;
    snprintf(path, sizeof path, "%.*s/lib%s.so", n, slash ? info.dli_fname : ".", dll);
    void *h = dlopen(path, RTLD_LAZY);
    return h ? dlsym(h, fn) : NULL;
}

/* A data file of the stand-ins: $<env> if set, else <name> beside this library. */
__attribute__((unused)) static FILE *sibling_file(const char *env, const char *name)
{
    Dl_info info;
    char path[4096];
    const char *p = getenv(env);
    if (p && *p) return fopen(p, "r");
    if (!dladdr((void *)sibling_file, &info) || !info.dli_fname) return NULL;
    const char *slash = strrchr(info.dli_fname, '/');
    snprintf(path, sizeof path, "%.*s/%s", slash ? (int)(slash - info.dli_fname) : 1, slash ? info.dli_fname : ".", name);
    return fopen(path, "r");
}
#endif
