/* Stand-in for shell32's FindExecutable (Mono looks for libshell32.so on LD_LIBRARY_PATH).
   Here the program that opens any document is xdg-open: it answers with the xdg-open found on
   PATH, or an error code when the file or xdg-open is missing, as the real call does. */
#include <limits.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <unistd.h>

#define SE_ERR_FNF 2
#define SE_ERR_NOASSOC 31

int FindExecutable(const char *file, const char *dir, char *result)
{
    char path[PATH_MAX], *dirs, *d, *save;
    const char *env = getenv("PATH");

    result[0] = '\0';
    if (dir && file[0] != '/') snprintf(path, sizeof path, "%s/%s", dir, file);
    else snprintf(path, sizeof path, "%s", file);
    if (access(path, F_OK) != 0) return SE_ERR_FNF;

    dirs = strdup(env ? env : "/usr/bin:/bin");
    for (d = strtok_r(dirs, ":", &save); d; d = strtok_r(NULL, ":", &save)) {
        snprintf(path, sizeof path, "%s/xdg-open", d);
        if (access(path, X_OK) == 0) {
            snprintf(result, 260, "%.259s", path);     /* MAX_PATH */
            free(dirs);
            return 42;
        }
    }
    free(dirs);
    return SE_ERR_NOASSOC;
}
