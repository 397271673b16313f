/* Stand-in for the Windows kernel32.dll under Mono: the profile (INI file) functions the suite
 * calls, GetPrivateProfileStringA and WritePrivateProfileStringA, working on real INI files.
 * Sections and keys match in any case; "\" in a path is taken as "/"; a file name without a
 * folder lives in the folder named by the WINDIR environment variable (Windows takes its Windows
 * folder), or the current folder when WINDIR is unset. The last part of a path matches in any case. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>
#include <dirent.h>

#define MAXLINE 4096

static void resolve(const char *file, char *out, size_t n)
{
    char path[MAXLINE];
    const char *windir = getenv("WINDIR");
    size_t i;
    if (strchr(file, '\\') == NULL && strchr(file, '/') == NULL && windir && *windir)
        snprintf(path, sizeof path, "%s/%s", windir, file);
    else
        snprintf(path, sizeof path, "%s", file);
    for (i = 0; path[i]; i++) if (path[i] == '\\') path[i] = '/';
    snprintf(out, n, "%s", path);
    /* the file's own name in any case */
    {
        char dir[MAXLINE];
        char *slash = strrchr(path, '/');
        const char *name = slash ? slash + 1 : path;
        DIR *d;
        struct dirent *e;
        if (slash) { memcpy(dir, path, slash - path); dir[slash - path] = 0; if (!*dir) strcpy(dir, "/"); }
        else strcpy(dir, ".");
        d = opendir(dir);
        if (!d) return;
        while ((e = readdir(d)) != NULL) {
            if (strcmp(e->d_name, name) == 0) break;
            if (strcasecmp(e->d_name, name) == 0) {
                if (slash) snprintf(out, n, "%s/%s", dir, e->d_name);
                else snprintf(out, n, "%s", e->d_name);
            }
        }
        closedir(d);
    }
}

static char *trim(char *s)
{
    char *e;
    while (isspace((unsigned char)*s)) s++;
    e = s + strlen(s);
    while (e > s && isspace((unsigned char)e[-1])) *--e = 0;
    return s;
}

/* 1 when the line is "[section]" (any case) */
static int is_section(const char *line, const char *section)
{
    char buf[MAXLINE], *t;
    snprintf(buf, sizeof buf, "%s", line);
    t = trim(buf);
    if (*t != '[') return 0;
    if (!section) return 1;
    {
        char *end = strchr(t, ']');
        if (!end) return 0;
        *end = 0;
        return strcasecmp(trim(t + 1), section) == 0;
    }
}

/* when the line is "key=value" for this key (any case), gives the value */
static char *key_value(char *line, const char *key)
{
    char *eq = strchr(line, '=');
    char k[MAXLINE];
    if (!eq || line[0] == ';') return NULL;
    memcpy(k, line, eq - line);
    k[eq - line] = 0;
    if (strcasecmp(trim(k), key) != 0) return NULL;
    return trim(eq + 1);
}

int GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                             char *ret, int size, const char *file)
{
    char path[MAXLINE], line[MAXLINE];
    const char *value = def ? def : "";
    char found[MAXLINE];
    int in = 0, chars = 0;
    size_t len;
    FILE *f;
    if (!ret || size <= 0) return 0;
    if (file && section && key) {
        resolve(file, path, sizeof path);
        f = fopen(path, "r");
        if (f) {
            while (fgets(line, sizeof line, f)) {
                char *t = trim(line), *v;
                if (*t == '[') { in = is_section(t, section); continue; }
                if (in && (v = key_value(t, key)) != NULL) {
                    len = strlen(v);
                    if (len >= 2 && (v[0] == '"' || v[0] == '\'') && v[len - 1] == v[0]) { v[len - 1] = 0; v++; }
                    snprintf(found, sizeof found, "%s", v);
                    value = found;
                    break;
                }
            }
            fclose(f);
        }
    }
    len = strlen(value);
    if ((int)len > size - 1) len = size - 1;
    memcpy(ret, value, len);
    ret[len] = 0;
    /* the characters copied, as the caller counts them (UTF-8 continuation bytes are no characters) */
    for (value = ret; *value; value++) chars += ((unsigned char)*value & 0xC0) != 0x80;
    return chars;
}

/* value NULL deletes the key, key NULL the whole section */
int WritePrivateProfileStringA(const char *section, const char *key, const char *value, const char *file)
{
    char path[MAXLINE], line[MAXLINE], tmp[MAXLINE + 8];
    FILE *in, *out;
    int insec = 0, seen = 0, done = 0;
    if (!section || !file) return 0;
    resolve(file, path, sizeof path);
    snprintf(tmp, sizeof tmp, "%s.tmp", path);
    out = fopen(tmp, "w");
    if (!out) return 0;
    in = fopen(path, "r");
    if (in) {
        while (fgets(line, sizeof line, in)) {
            char copy[MAXLINE], *t;
            snprintf(copy, sizeof copy, "%s", line);
            t = trim(copy);
            if (*t == '[') {
                if (insec && !done && key && value) { fprintf(out, "%s=%s\n", key, value); done = 1; }
                insec = is_section(t, section);
                if (insec) seen = 1;
                if (insec && !key) continue;
            } else if (insec) {
                if (!key) continue;
                if (key_value(t, key) != NULL) {
                    if (value && !done) fprintf(out, "%s=%s\n", key, value);
                    done = 1;
                    continue;
                }
            }
            fputs(line, out);
            if (line[strlen(line) - 1] != '\n') fputc('\n', out);
        }
        fclose(in);
    }
    if (!done && key && value) {
        if (!seen || !insec) fprintf(out, "[%s]\n", section);
        fprintf(out, "%s=%s\n", key, value);
    }
    fclose(out);
    return rename(tmp, path) == 0;
}
