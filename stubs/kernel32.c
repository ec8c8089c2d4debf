/* Stand-in for Windows' kernel32 on Linux: GetLongPathNameW alone, with the UTF-8 strings Mono
   hands over. An existing path is its own long name, its length in UTF-16 units; a missing one gives 0. */
#include <string.h>
#include <unistd.h>

int GetLongPathNameW(const char *shortPath, char *longPath, int size)
{
    int length = 0;

    if (access(shortPath, F_OK) != 0) return 0;
    for (const char *c = shortPath; *c; c++) length += ((*c & 0xC0) != 0x80) + ((*c & 0xF8) == 0xF0);
    if (strlen(shortPath) < size) strcpy(longPath, shortPath);
    return length;
}
