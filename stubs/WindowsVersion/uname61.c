/* Stand-in for Windows 7's version report: Mono builds Environment.OSVersion from uname(2),
   so this LD_PRELOAD library makes uname report release 6.1 (Windows 7's version number). */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <string.h>
#include <sys/utsname.h>

int uname(struct utsname *buf)
{
    int (*real_uname)(struct utsname *) = (int (*)(struct utsname *))dlsym(RTLD_NEXT, "uname");
    int ret = real_uname(buf);
    if (ret == 0)
        strcpy(buf->release, "6.1");
    return ret;
}
