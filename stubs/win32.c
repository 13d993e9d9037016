/* Stand-in for the Windows API that src/Main.vb Declares: kernel32's GetVersionExA and GetSystemInfo
   and user32's GetSystemMetrics. Built as libkernel32.so and libuser32.so, which Mono loads beside
   the kicker in place of the Windows DLLs. */
#include <stdio.h>
#include <sys/utsname.h>

/* The start of OSVERSIONINFOEX, which is all of OSVERSIONINFO. */
typedef struct {
    int dwOSVersionInfoSize, dwMajorVersion, dwMinorVersion, dwBuildNumber, dwPlatformId;
    char szCSDVersion[128];
} OSVERSIONINFOA;

/* Fills in the major, minor and build numbers of the running system's release. */
int GetVersionExA(OSVERSIONINFOA *o)
{
    struct utsname u;
    if ((o->dwOSVersionInfoSize != 156 && o->dwOSVersionInfoSize != 148) || uname(&u) != 0)
        return 0;
    sscanf(u.release, "%d.%d.%d", &o->dwMajorVersion, &o->dwMinorVersion, &o->dwBuildNumber);
    return 1;
}

/* Nothing reads the structure, so it is left as it is. */
int GetSystemInfo(void *o)
{
    return 0;
}

/* No metric is set here; for SM_SERVERR2, this is no Windows Server 2003 R2. */
int GetSystemMetrics(int nIndex)
{
    return 0;
}
