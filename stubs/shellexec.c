/* Stand-in for the Windows shell's handling of an address (what ShellExecute does with
   "http://..."). Debian's Mono 6.8 looks for xdg-open when Process.Start is given an address,
   but never runs it. Preloaded into mono (LD_PRELOAD=stubs/shellexec.so), this makes an
   address look like a program to Mono, and when Mono starts that program it runs the first
   xdg-open on PATH with the address instead. Every other path goes to the C library. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <string.h>
#include <sys/stat.h>
#include <unistd.h>

/* The address within a path such as /cwd/http://host/page/, or NULL. */
static const char *address(const char *path)
{
    const char *start = strstr(path, "://");
    if (start == NULL)
        return NULL;
    while (start > path && start[-1] != '/')
        start--;
    return start;
}

int access(const char *path, int mode)
{
    if (address(path) != NULL)
        return 0;
    return ((int (*)(const char *, int))dlsym(RTLD_NEXT, "access"))(path, mode);
}

int stat(const char *path, struct stat *buf)
{
    if (address(path) != NULL) {
        memset(buf, 0, sizeof *buf);
        buf->st_mode = S_IFREG | 0755;
        return 0;
    }
    return ((int (*)(const char *, struct stat *))dlsym(RTLD_NEXT, "stat"))(path, buf);
}

int execve(const char *path, char *const argv[], char *const envp[])
{
    const char *url = address(path);
    if (url != NULL) {
        char *const open_argv[] = {"xdg-open", (char *)url, NULL};
        return execvpe("xdg-open", open_argv, envp);
    }
    return ((int (*)(const char *, char *const[], char *const[]))dlsym(RTLD_NEXT, "execve"))(path, argv, envp);
}
