/* Stand-in for Windows' wininet.dll: the FTP entry points that src/modWinInet.vb declares,
   built as libwininet.so for Mono, doing the FTP work through libcurl.
   Errors go through errno, which Mono hands to Err.LastDllError. */
#include <ctype.h>
#include <errno.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <curl/curl.h>

typedef struct {
    unsigned attr, times[6], sizeHigh, sizeLow, reserved[2];
    char name[260], alternate[14];
} FIND_DATA;

typedef struct {
    CURL *curl;
    char url[300], userpwd[300], cwd[1024];
    char *list, *next;
} HANDLE;

static HANDLE *handles[256];
static char reply[1024];

static int new_handle(void) {
    for (int i = 1; i < 256; i++)
        if (!handles[i]) { handles[i] = calloc(1, sizeof(HANDLE)); return i; }
    errno = 8;
    return 0;
}

static size_t on_reply(char *text, size_t size, size_t count, void *unused) {
    snprintf(reply, sizeof reply, "%.*s", (int)(size * count), text);
    return size * count;
}

static int fail(CURLcode result) {
    errno = result == CURLE_COULDNT_RESOLVE_HOST ? 12007 : result == CURLE_COULDNT_CONNECT ? 12029 : 12003;
    return 0;
}

static void add_escaped(char *url, const char *text) {
    for (url += strlen(url); *text; text++)
        url += sprintf(url, isalnum((unsigned char)*text) || strchr("/-._~", *text) ? "%c" : "%%%02X", (unsigned char)*text);
}

/* Runs one request on the connection, for the file name in the folder dir (a folder when name is ""). */
static CURLcode run(HANDLE *h, const char *dir, const char *name, void (*setup)(CURL *, void *), void *data) {
    char url[4096];
    strcpy(url, h->url);
    add_escaped(url, dir);
    if (*dir) strcat(url, "/");
    add_escaped(url, name);
    curl_easy_reset(h->curl);
    curl_easy_setopt(h->curl, CURLOPT_URL, url);
    curl_easy_setopt(h->curl, CURLOPT_USERPWD, h->userpwd);
    curl_easy_setopt(h->curl, CURLOPT_HEADERFUNCTION, on_reply);
    if (setup) setup(h->curl, data);
    else curl_easy_setopt(h->curl, CURLOPT_NOBODY, 1L);
    return curl_easy_perform(h->curl);
}

static HANDLE *connection(int handle) {
    if (handle > 0 && handle < 256 && handles[handle] && handles[handle]->curl) return handles[handle];
    errno = 6;
    return NULL;
}

int InternetOpenA(const char *agent, int access, const char *proxy, const char *bypass, int flags) {
    return new_handle();
}

int InternetCloseHandle(int handle) {
    HANDLE *h = handle > 0 && handle < 256 ? handles[handle] : NULL;
    if (!h) { errno = 6; return 0; }
    if (h->curl) curl_easy_cleanup(h->curl);
    free(h->list);
    free(h);
    handles[handle] = NULL;
    return 1;
}

int InternetConnectA(int session, const char *server, unsigned short port, const char *user, const char *password,
                     int service, int flags, int context) {
    int handle = new_handle();
    if (!handle) return 0;
    HANDLE *h = handles[handle];
    h->curl = curl_easy_init();
    snprintf(h->url, sizeof h->url, "ftp://%s:%d/", server, port ? port : 21);
    snprintf(h->userpwd, sizeof h->userpwd, "%s:%s", user, password);
    CURLcode result = run(h, "", "", NULL, NULL);
    if (result == CURLE_OK) return handle;
    InternetCloseHandle(handle);
    return fail(result);
}

int FtpSetCurrentDirectoryA(int handle, const char *directory) {
    HANDLE *h = connection(handle);
    if (!h) return 0;
    char dir[1024], part[1024];
    strcpy(dir, *directory == '/' || *directory == '\\' ? "" : h->cwd);
    for (const char *p = directory; *p; p += strcspn(p, "/\\"), p += *p != 0) {
        snprintf(part, sizeof part, "%.*s", (int)strcspn(p, "/\\"), p);
        char *last = strrchr(dir, '/');
        if (!strcmp(part, "..")) *(last ? last : dir) = 0;
        else if (*part && strcmp(part, ".")) snprintf(dir + strlen(dir), sizeof dir - strlen(dir), "%s%s", *dir ? "/" : "", part);
    }
    CURLcode result = run(h, dir, "", NULL, NULL);
    if (result) return fail(result);
    strcpy(h->cwd, dir);
    return 1;
}

static void download(CURL *curl, void *file) { curl_easy_setopt(curl, CURLOPT_WRITEDATA, file); }

static void upload(CURL *curl, void *file) {
    curl_easy_setopt(curl, CURLOPT_UPLOAD, 1L);
    curl_easy_setopt(curl, CURLOPT_READDATA, file);
}

/* Moves the remote file of the current folder to or from the local file, opened with mode. */
static int transfer(int handle, const char *remote, const char *local, const char *mode, void (*setup)(CURL *, void *)) {
    HANDLE *h = connection(handle);
    if (!h) return 0;
    FILE *file = fopen(local, mode);
    if (!file) return 0;
    CURLcode result = run(h, h->cwd, remote, setup, file);
    fclose(file);
    if (result && *mode == 'w') remove(local);
    return result ? fail(result) : 1;
}

int FtpGetFileA(int handle, const char *remote, const char *local, int failIfExists, int attributes, int flags, int context) {
    return transfer(handle, remote, local, "wb", download);
}

int FtpPutFileA(int handle, const char *local, const char *remote, int flags, int context) {
    return transfer(handle, remote, local, "rb", upload);
}

static void commands(CURL *curl, void *list) {
    curl_easy_setopt(curl, CURLOPT_NOBODY, 1L);
    curl_easy_setopt(curl, CURLOPT_POSTQUOTE, list);
}

static int command(int handle, const char *first, const char *second) {
    HANDLE *h = connection(handle);
    if (!h) return 0;
    struct curl_slist *list = curl_slist_append(NULL, first);
    if (second) list = curl_slist_append(list, second);
    CURLcode result = run(h, h->cwd, "", commands, list);
    curl_slist_free_all(list);
    return result ? fail(result) : 1;
}

int FtpDeleteFileA(int handle, const char *name) {
    char line[1100];
    snprintf(line, sizeof line, "DELE %s", name);
    return command(handle, line, NULL);
}

int FtpRenameFileA(int handle, const char *existing, const char *new_name) {
    char from[1100], to[1100];
    snprintf(from, sizeof from, "RNFR %s", existing);
    snprintf(to, sizeof to, "RNTO %s", new_name);
    return command(handle, from, to);
}

/* Fills data with the next entry of the MLSD listing, leaving out the folder itself and its parent. */
int InternetFindNextFileA(int handle, FIND_DATA *data) {
    HANDLE *h = handle > 0 && handle < 256 ? handles[handle] : NULL;
    if (!h || !h->list) { errno = 6; return 0; }
    while (*h->next) {
        char *line = h->next, *name = strchr(line, ' ');
        h->next += strcspn(line, "\r\n");
        h->next += strspn(h->next, "\r\n");
        if (!name || name > h->next || strstr(line, "type=cdir") == line || strstr(line, "type=pdir") == line) continue;
        memset(data, 0, sizeof *data);
        data->attr = strncmp(line, "type=dir;", 9) ? 0x80 : 0x10;
        snprintf(data->name, sizeof data->name, "%.*s", (int)strcspn(name + 1, "\r\n"), name + 1);
        return 1;
    }
    errno = 18;
    return 0;
}

static void listing(CURL *curl, void *file) {
    curl_easy_setopt(curl, CURLOPT_CUSTOMREQUEST, "MLSD");
    curl_easy_setopt(curl, CURLOPT_WRITEDATA, file);
}

int FtpFindFirstFileA(int handle, const char *pattern, FIND_DATA *data, int flags, int context) {
    HANDLE *h = connection(handle);
    if (!h) return 0;
    int find = new_handle();
    if (!find) return 0;
    size_t size;
    FILE *file = open_memstream(&handles[find]->list, &size);
    CURLcode result = run(h, h->cwd, "", listing, file);
    fclose(file);
    handles[find]->next = handles[find]->list;
    if (result) { InternetCloseHandle(find); return fail(result); }
    if (InternetFindNextFileA(find, data)) return find;
    InternetCloseHandle(find);
    errno = 18;
    return 0;
}

int InternetGetLastResponseInfoA(unsigned *code, char *buffer, unsigned *length) {
    size_t needed = strlen(reply) + 1;
    *code = atoi(reply);
    if (!buffer || *length < needed) { *length = needed; errno = 122; return 0; }
    strcpy(buffer, reply);
    *length = needed - 1;
    return 1;
}
