/* Stand-in for Windows' rasapi32.dll (dial-up networking, a host that is not rebuilt here).
   Built into librasapi32.so, where Mono finds it for Lib "rasapi32.dll", with the two functions
   that the program calls. The phone book is a text file with one "[Entry name]" section per
   connection, as Windows keeps it; its path is the RAS_PHONEBOOK setting (environment). */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define ERROR_INVALID_PARAMETER 87
#define ERROR_BUFFER_TOO_SMALL 603
#define ERROR_INVALID_SIZE 632

typedef struct {
    int32_t dwSize;
    uint16_t szEntryName[256 + 1];
    int32_t dwFlags;
    uint16_t szPhonebookPath[260 + 1];
} RASENTRYNAMEW;

/* The codes it knows, the rasdial stand-in's (623, 631) among them. */
static const struct { unsigned code; const char *text; } known[] = {
    {600, "An operation is still pending."},
    {603, "The buffer given is too small for the result."},
    {608, "The device named does not exist."},
    {619, "The port has been disconnected."},
    {621, "The phone book file could not be opened."},
    {623, "No phone book entry was found for this connection."},
    {628, "The connection was closed by the remote computer."},
    {631, "The user ended the connection."},
    {632, "The structure has the wrong size."},
    {678, "The remote computer did not answer."},
    {691, "The user name or password was not accepted."},
};

int RasGetErrorStringA(unsigned code, char *buffer, unsigned size)
{
    for (size_t i = 0; i < sizeof known / sizeof known[0]; i++)
        if (known[i].code == code) {
            if (strlen(known[i].text) + 1 > size) return ERROR_BUFFER_TOO_SMALL;
            strcpy(buffer, known[i].text);
            return 0;
        }
    return ERROR_INVALID_PARAMETER;
}

/* UTF-8 text into UTF-16 (the Basic Multilingual Plane), cut to fit and NUL-ended. */
static void widen(uint16_t *to, size_t room, const char *from)
{
    const unsigned char *s = (const unsigned char *)from;
    size_t n = 0;
    while (*s && n + 1 < room) {
        unsigned c = *s++;
        if (c >= 0xE0 && s[0] && s[1]) { c = ((c & 0x0F) << 12) | ((s[0] & 0x3F) << 6) | (s[1] & 0x3F); s += 2; }
        else if (c >= 0xC0 && s[0]) { c = ((c & 0x1F) << 6) | (s[0] & 0x3F); s += 1; }
        to[n++] = (uint16_t)c;
    }
    to[n] = 0;
}

int RasEnumEntries(const void *reserved, const void *phonebook, RASENTRYNAMEW *entries, int32_t *bytes, int32_t *count)
{
    (void)reserved; (void)phonebook;
    if (!entries || !bytes || !count) return ERROR_INVALID_PARAMETER;
    if (entries[0].dwSize != (int32_t)sizeof(RASENTRYNAMEW)) return ERROR_INVALID_SIZE;
    const char *path = getenv("RAS_PHONEBOOK");
    char names[64][257];
    int n = 0;
    FILE *book = path ? fopen(path, "r") : NULL;
    if (book) {
        char line[512];
        while (n < 64 && fgets(line, sizeof line, book)) {
            char *end = line + strcspn(line, "\r\n");
            *end = 0;
            if (line[0] == '[' && end > line + 1 && end[-1] == ']') {
                end[-1] = 0;
                snprintf(names[n++], sizeof names[0], "%s", line + 1);
            }
        }
        fclose(book);
    }
    int32_t needed = n * (int32_t)sizeof(RASENTRYNAMEW);
    *count = n;
    if (*bytes < needed) {
        *bytes = needed;
        return ERROR_BUFFER_TOO_SMALL;
    }
    *bytes = needed;
    for (int i = 0; i < n; i++) {
        entries[i].dwSize = sizeof(RASENTRYNAMEW);
        widen(entries[i].szEntryName, 257, names[i]);
        entries[i].dwFlags = 0;
        widen(entries[i].szPhonebookPath, 261, path);
    }
    return 0;
}
