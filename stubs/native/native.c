/*
 * Stand-in for the mail server's native libraries and the Windows calls, written from the
 * callers in src/: the queue library MEAIQUE.dll (GenerateQueueFile, GenerateMessageFromTemplate),
 * kernel32 GetComputerNameA and shell32.dll ShellExecuteA. The one C file of the project; the
 * build compiles it into libcylatia-native.so and CylaTia.dll.config maps the DLL names onto it.
 * Strings come as Ansi; paths may use backslashes, which are read as slashes.
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <unistd.h>
#include <sys/stat.h>

static char *unix_path(const char *path)
{
    char *p = strdup(path), *c;
    for (c = p; *c; c++)
        if (*c == '\\') *c = '/';
    return p;
}

static int file_exists(const char *path)
{
    struct stat st;
    char *p = unix_path(path);
    int found = stat(p, &st) == 0;
    free(p);
    return found;
}

/* Writes <message file>.env beside the message: its id, its sender and one line per recipient
 * of the list (separated by commas or semicolons). 1 when written; 0 when the message is missing. */
int GenerateQueueFile(char **message_file, char **sender, char **recipients, char **message_id)
{
    char *path, *list, *item;
    FILE *f;
    if (!file_exists(*message_file)) return 0;
    path = unix_path(*message_file);
    path = realloc(path, strlen(path) + 5);
    strcat(path, ".env");
    f = fopen(path, "w");
    free(path);
    if (!f) return 0;
    fprintf(f, "Message-ID: %s\r\nFrom: %s\r\n", *message_id, *sender);
    list = strdup(*recipients);
    for (item = strtok(list, ",;"); item; item = strtok(NULL, ",;")) {
        while (*item == ' ') item++;
        if (*item) fprintf(f, "To: %s\r\n", item);
    }
    free(list);
    return fclose(f) == 0;
}

/* Writes the character code as UTF-8 at o; the number of bytes. */
static int utf8(unsigned long c, char *o)
{
    static const unsigned char lead[] = { 0, 0x00, 0xC0, 0xE0, 0xF0 };   /* by the number of bytes */
    int n = c < 0x80 ? 1 : c < 0x800 ? 2 : c < 0x10000 ? 3 : 4, i;
    for (i = n - 1; i > 0; i--, c >>= 6) o[i] = (char)(0x80 | (c & 0x3F));
    o[0] = (char)(lead[n] | c);
    return n;
}

/* The text of the XML element or attribute value from s to end, with the five predefined
 * entities and character references (&#233; &#xE9;, as UTF-8) decoded; a decoded text is never
 * longer than its source. */
static char *xml_text(const char *s, const char *end)
{
    static const char *names[] = { "&lt;", "&gt;", "&amp;", "&quot;", "&apos;" };
    static const char chars[] = "<>&\"'";
    char *out = malloc(end - s + 1), *o = out, *stop;
    unsigned long code;
    int i;
    while (s < end) {
        if (s[0] == '&' && s[1] == '#') {
            code = s[2] == 'x' ? strtoul(s + 3, &stop, 16) : strtoul(s + 2, &stop, 10);
            if (stop < end && *stop == ';' && code > 0 && code <= 0x10FFFF) {
                o += utf8(code, o);
                s = stop + 1;
                continue;
            }
        }
        for (i = 0; i < 5; i++)
            if (strncmp(s, names[i], strlen(names[i])) == 0) break;
        if (i < 5) { *o++ = chars[i]; s += strlen(names[i]); }
        else *o++ = *s++;
    }
    *o = 0;
    return out;
}

/* Copies the template to the output with each {name} replaced by the value of
 * <param name="name">value</param> in the list (<param name="name" /> for an empty value).
 * 1 when written; 0 when the template cannot be read or the output not written. */
int GenerateMessageFromTemplate(char **template_file, char **output_file, char **param_list)
{
    char *path = unix_path(*template_file), *text, *key, *value, *at, *p, *q;
    size_t size = 0, from, got;
    FILE *f = fopen(path, "rb");
    free(path);
    if (!f) return 0;
    text = malloc(4097);
    while ((got = fread(text + size, 1, 4096, f)) > 0) {
        size += got;
        text = realloc(text, size + 4097);
    }
    text[size] = 0;
    if (ferror(f)) { fclose(f); free(text); return 0; }
    fclose(f);

    for (p = strstr(*param_list, "<param name=\""); p; p = strstr(p, "<param name=\"")) {
        p += 13;
        q = strchr(p, '"');
        if (!q) break;
        value = xml_text(p, q);
        key = malloc(strlen(value) + 3);
        sprintf(key, "{%s}", value);
        free(value);
        p = strchr(q, '>');
        if (p && p[-1] == '/') q = p--;    /* an empty element: the value from p + 1 to q is "" */
        else q = p ? strstr(p, "</param>") : NULL;
        if (!q) { free(key); break; }
        value = xml_text(p + 1, q);
        for (from = 0; (at = strstr(text + from, key)) != NULL; ) {
            char *next = malloc(strlen(text) - strlen(key) + strlen(value) + 1);
            from = (at - text) + strlen(value);
            memcpy(next, text, at - text);
            strcpy(next + (at - text), value);
            strcat(next, at + strlen(key));
            free(text);
            text = next;
        }
        free(key);
        free(value);
        p = q;
    }

    path = unix_path(*output_file);
    f = fopen(path, "wb");
    free(path);
    if (!f) { free(text); return 0; }
    got = fwrite(text, 1, strlen(text), f) == strlen(text);
    free(text);
    return fclose(f) == 0 && got;
}

/* This machine's host name and its length; 0 with the needed size when the buffer is too small. */
int GetComputerNameA(char *buffer, int *size)
{
    char name[256];
    int length;
    if (gethostname(name, sizeof name) != 0) return 0;
    name[sizeof name - 1] = 0;
    length = strlen(name);
    if (length + 1 > *size) { *size = length + 1; return 0; }
    strcpy(buffer, name);
    *size = length;
    return 1;
}

/* There is no desktop here to open a document with: a document that exists answers success
 * (above 32), a missing one 2 (file not found). */
int ShellExecuteA(int hwnd, const char *operation, const char *file, const char *parameters,
                  const char *directory, int show)
{
    return file_exists(file) ? 42 : 2;
}
