/* Stand-in for the Windows kernel32 INI functions GetPrivateProfileStringA,
   WritePrivateProfileStringA and GetPrivateProfileSectionNamesA, which the program
   declares with `Declare ... Lib "kernel32"`. Mono maps the DLL name to this library
   through <dllmap> in SolreDor.exe.config. ANSI semantics: names match without regard
   to case, a missing key gives the default, counts exclude the final NUL. */
#include <ctype.h>
#include <dirent.h>
#include <pthread.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/stat.h>

typedef struct { char **l; int n; const char *eol; } Ini;

/* One call at a time, as the program's worker threads share the files. */
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;

/* Windows path -> this machine: drive letter dropped, backslashes made slashes, and each
   part that is not there as written looked up without regard to case. */
static char *unixpath(const char *p) {
  char *s, *out, *q, *tok;
  size_t n;
  if (!p) return NULL;
  if (isalpha((unsigned char)p[0]) && p[1] == ':') p += 2;
  s = strdup(p);
  for (q = s; *q; q++) if (*q == '\\') *q = '/';
  n = strlen(s) + 2;
  out = calloc(n, 1);
  if (s[0] == '/') strcpy(out, "/");
  for (tok = strtok(s, "/"); tok; tok = strtok(NULL, "/")) {
    size_t base = strlen(out);
    struct stat st;
    DIR *d;
    struct dirent *e;
    if (base && out[base - 1] != '/') { strcat(out, "/"); base++; }
    strcat(out, tok);
    if (stat(out, &st) == 0) continue;
    out[base] = 0;
    d = opendir(base ? out : ".");
    if (d) {
      while ((e = readdir(d)))
        if (!strcasecmp(e->d_name, tok) && strlen(e->d_name) == strlen(tok)) { tok = e->d_name; break; }
      strcat(out, tok);
      closedir(d);
    } else strcat(out, tok);
  }
  free(s);
  return out;
}

static char *trim(char *s) {
  char *e;
  while (*s && isspace((unsigned char)*s)) s++;
  e = s + strlen(s);
  while (e > s && isspace((unsigned char)e[-1])) *--e = 0;
  return s;
}

static void load(Ini *ini, const char *path) {
  FILE *f = fopen(path, "rb");
  char *line = NULL;
  size_t cap = 0;
  ssize_t len;
  ini->l = NULL; ini->n = 0; ini->eol = "\r\n";
  if (!f) return;
  while ((len = getline(&line, &cap, f)) >= 0) {
    if (ini->n == 0 && len > 0 && line[len - 1] == '\n' && (len < 2 || line[len - 2] != '\r')) ini->eol = "\n";
    while (len > 0 && (line[len - 1] == '\n' || line[len - 1] == '\r')) line[--len] = 0;
    ini->l = realloc(ini->l, sizeof(char *) * (ini->n + 1));
    ini->l[ini->n++] = strdup(line);
  }
  free(line);
  fclose(f);
}

static void unload(Ini *ini) {
  int i;
  for (i = 0; i < ini->n; i++) free(ini->l[i]);
  free(ini->l);
}

/* Section name of line i into buf, or 0 when it is not a section line. */
static int secname(const char *line, char *buf, size_t size) {
  char *t, *e, *s = strdup(line);
  int ok = 0;
  t = trim(s);
  if (*t == '[' && (e = strchr(t, ']'))) {
    *e = 0;
    snprintf(buf, size, "%s", trim(t + 1));
    ok = 1;
  }
  free(s);
  return ok;
}

/* Key of a key line into buf; value pointer (or "") into *val. 0 for blank/comment lines. */
static int keyname(const char *line, char *buf, size_t size, char **val) {
  char *s = strdup(line), *t = trim(s), *eq;
  int ok = 0;
  if (*t && *t != ';' && *t != '[') {
    eq = strchr(t, '=');
    if (eq) *eq = 0;
    snprintf(buf, size, "%s", trim(t));
    if (val) *val = strdup(eq ? trim(eq + 1) : "");
    ok = 1;
  }
  free(s);
  return ok;
}

static int blank(const char *s) {
  while (*s && isspace((unsigned char)*s)) s++;
  return !*s;
}

static int findsec(Ini *ini, const char *sec) {
  char b[1024];
  int i;
  for (i = 0; i < ini->n; i++)
    if (secname(ini->l[i], b, sizeof b) && !strcasecmp(b, sec)) return i;
  return -1;
}

/* Line after the section's last line (next section or end of file). */
static int secend(Ini *ini, int s) {
  char b[1024];
  int i;
  for (i = s + 1; i < ini->n; i++)
    if (secname(ini->l[i], b, sizeof b)) break;
  return i;
}

static int findkey(Ini *ini, int s, const char *key, char **val) {
  char b[1024];
  int i, e = secend(ini, s);
  for (i = s + 1; i < e; i++) {
    char *v = NULL;
    if (keyname(ini->l[i], b, sizeof b, &v) && !strcasecmp(b, key)) {
      if (val) *val = v; else free(v);
      return i;
    }
    free(v);
  }
  return -1;
}

/* Copies a list of names, each NUL-ended, plus a final NUL; Windows counts when cut short. */
static int putlist(char *buf, int size, char **names, int n) {
  int pos = 0, i;
  if (!buf || size <= 0) return 0;
  if (size == 1) { buf[0] = 0; return 0; }
  for (i = 0; i < n; i++) {
    int len = (int)strlen(names[i]);
    if (pos + len + 2 > size) {
      int room = size - 2 - pos;
      if (room > 0) { memcpy(buf + pos, names[i], room); pos += room; }
      buf[pos] = 0; buf[pos + 1] = 0;
      return size - 2;
    }
    memcpy(buf + pos, names[i], len + 1);
    pos += len + 1;
  }
  buf[pos] = 0;
  if (pos == 0) buf[1] = 0;
  return pos;
}

static int copyval(char *buf, int size, const char *v) {
  int len = (int)strlen(v);
  if (!buf || size <= 0) return 0;
  if (len > size - 1) len = size - 1;
  memcpy(buf, v, len);
  buf[len] = 0;
  return len;
}

static int getstr(const char *sec, const char *key, const char *def, char *buf, int size, const char *file) {
  Ini ini;
  char *path = unixpath(file), *val = NULL, **names = NULL, b[1024];
  int s, i, n = 0, r;
  load(&ini, path ? path : "");
  free(path);
  if (!sec || !key) {
    int from = 0, to = ini.n;
    if (sec) { from = findsec(&ini, sec); to = from < 0 ? 0 : secend(&ini, from); from++; }
    for (i = from; i < to; i++) {
      if (sec ? !keyname(ini.l[i], b, sizeof b, NULL) : !secname(ini.l[i], b, sizeof b)) continue;
      names = realloc(names, sizeof(char *) * (n + 1));
      names[n++] = strdup(b);
    }
    r = putlist(buf, size, names, n);
    for (i = 0; i < n; i++) free(names[i]);
    free(names);
  } else {
    s = findsec(&ini, sec);
    if (s >= 0 && findkey(&ini, s, key, &val) >= 0) {
      size_t len = strlen(val);
      if (len >= 2 && (val[0] == '"' || val[0] == '\'') && val[len - 1] == val[0]) {
        val[len - 1] = 0;
        memmove(val, val + 1, len - 1);
      }
      r = copyval(buf, size, val);
      free(val);
    } else {
      char *d = strdup(def ? def : ""), *e = d + strlen(d);
      while (e > d && e[-1] == ' ') *--e = 0;
      r = copyval(buf, size, d);
      free(d);
    }
  }
  unload(&ini);
  return r;
}


static int putstr(const char *sec, const char *key, const char *value, const char *file) {
  Ini ini;
  char *path, *line = NULL;
  int s, k, i, e, at = -1, del0 = -1, del1 = -1;
  FILE *f;
  if (!sec) return !key && !value;
  path = unixpath(file);
  if (!path) return 0;
  load(&ini, path);
  s = findsec(&ini, sec);
  if (!key) {
    if (s >= 0) { del0 = s; del1 = secend(&ini, s); }
  } else if (!value) {
    if (s >= 0 && (k = findkey(&ini, s, key, NULL)) >= 0) { del0 = k; del1 = k + 1; }
  } else {
    char b[1024];
    k = s >= 0 ? findkey(&ini, s, key, NULL) : -1;
    if (k >= 0) keyname(ini.l[k], b, sizeof b, NULL);
    line = malloc(strlen(k >= 0 ? b : key) + strlen(value) + 2);
    sprintf(line, "%s=%s", k >= 0 ? b : key, value);
    if (k >= 0) {
      free(ini.l[k]);
      ini.l[k] = line;
      line = NULL;
    } else if (s >= 0) {
      e = secend(&ini, s);
      for (at = e; at > s + 1 && blank(ini.l[at - 1]); at--);
    }
  }
  f = fopen(path, "wb");
  free(path);
  if (!f) { unload(&ini); free(line); return 0; }
  for (i = 0; i < ini.n; i++) {
    if (i == at) fprintf(f, "%s%s", line, ini.eol);
    if (i < del0 || i >= del1) fprintf(f, "%s%s", ini.l[i], ini.eol);
  }
  if (line && at < 0) {
    if (ini.n > 0 && !blank(ini.l[ini.n - 1])) fputs(ini.eol, f);
    fprintf(f, "[%s]%s", sec, ini.eol);
  }
  if (line && (at < 0 || at == ini.n)) fprintf(f, "%s%s", line, ini.eol);
  free(line);
  unload(&ini);
  return fclose(f) == 0;
}

int GetPrivateProfileStringA(const char *sec, const char *key, const char *def, char *buf, int size, const char *file) {
  int r;
  pthread_mutex_lock(&lock);
  r = getstr(sec, key, def, buf, size, file);
  pthread_mutex_unlock(&lock);
  return r;
}

int GetPrivateProfileSectionNamesA(char *buf, int size, const char *file) {
  return GetPrivateProfileStringA(NULL, NULL, NULL, buf, size, file);
}

int WritePrivateProfileStringA(const char *sec, const char *key, const char *value, const char *file) {
  int r;
  pthread_mutex_lock(&lock);
  r = putstr(sec, key, value, file);
  pthread_mutex_unlock(&lock);
  return r;
}
