/* Stand-in for the two kernel32 functions the add-in declares: SetDllDirectoryA and Sleep. */
#include <sys/stat.h>
#include <unistd.h>

/* Nonzero when path names a folder (or is null). Mono finds the libraries beside the assembly, so
   the folder changes no search. */
int SetDllDirectoryA(const char *path)
{
    struct stat st;
    return !path || (stat(path, &st) == 0 && S_ISDIR(st.st_mode));
}

void Sleep(int ms)
{
    usleep(ms > 0 ? ms * 1000 : 0);
}
