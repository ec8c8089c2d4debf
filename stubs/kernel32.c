/* Stand-in for Windows' kernel32 on Linux, with only GetLongPathNameA. No Linux path has a
   short form: an existing one is its own long name; a missing one gives 0, as on Windows. */
#include <string.h>
#include <unistd.h>

int GetLongPathNameA(const char *shortPath, char *longPath, int size)
{
    int length = strlen(shortPath);

    if (access(shortPath, F_OK) != 0) return 0;
    if (length < size) memcpy(longPath, shortPath, length + 1);
    return length;
}
