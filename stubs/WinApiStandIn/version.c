/* Windows API stand-in (Mono on Linux): kernel32's GetVersionEx, which 013's IsWorkstation calls to
 * tell a workstation from a server (the operating system's name in a trace header, the snapshot
 * library that 016 picks). The version is the Linux kernel's release, as Mono's
 * Environment.OSVersion gives it. A workstation is a machine that a user sits at: its chassis, as
 * systemd names it (CHASSIS= in /etc/machine-info, else the firmware's SMBIOS chassis type), is a
 * desktop, laptop, convertible, tablet or handset; every other machine (servers, virtual machines,
 * containers, a chassis that is not known) answers as a server. No machine here is a domain
 * controller. */
#include "winapi.h"
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/utsname.h>

#define VER_PLATFORM_WIN32_NT 2
#define VER_NT_WORKSTATION 1
#define VER_NT_SERVER 3

typedef struct {                                   /* OSVERSIONINFOEXW; OSVERSIONINFOW ends before wServicePackMajor */
    DWORD dwOSVersionInfoSize, dwMajorVersion, dwMinorVersion, dwBuildNumber, dwPlatformId;
    WCHAR szCSDVersion[128];
    uint16_t wServicePackMajor, wServicePackMinor, wSuiteMask;
    uint8_t wProductType, wReserved;
} OSVERSIONINFOEXW;

#define OSVERSIONINFOW_SIZE 276

static int is_workstation(void)
{
    char line[256], chassis[64] = "";
    FILE *f = fopen("/etc/machine-info", "r");
    if (f != NULL) {
        while (fgets(line, sizeof line, f) != NULL)
            if (sscanf(line, "CHASSIS=%63[a-z]", chassis) == 1 || sscanf(line, "CHASSIS=\"%63[a-z]", chassis) == 1) break;
        fclose(f);
    }
    if (chassis[0])
        return strcmp(chassis, "desktop") == 0 || strcmp(chassis, "laptop") == 0 || strcmp(chassis, "convertible") == 0 ||
               strcmp(chassis, "tablet") == 0 || strcmp(chassis, "handset") == 0;
    int type = 0;
    f = fopen("/sys/class/dmi/id/chassis_type", "r");
    if (f != NULL) {
        if (fscanf(f, "%d", &type) != 1) type = 0;
        fclose(f);
    }
    switch (type) {                                /* SMBIOS: desktops, portables, tablets, all-in-ones */
    case 3: case 4: case 6: case 7: case 8: case 9: case 10: case 11: case 13: case 14: case 15: case 16:
    case 30: case 31: case 32: case 35: case 36:
        return 1;
    default:
        return 0;
    }
}

BOOL GetVersionExW(OSVERSIONINFOEXW *info)
{
    if (info == NULL) { set_last_error(ERROR_INVALID_PARAMETER); return FALSE; }
    DWORD size = info->dwOSVersionInfoSize;
    if (size != OSVERSIONINFOW_SIZE && size != sizeof(OSVERSIONINFOEXW)) { set_last_error(ERROR_INSUFFICIENT_BUFFER); return FALSE; }
    memset(info, 0, size);
    info->dwOSVersionInfoSize = size;
    struct utsname u;
    if (uname(&u) == 0) sscanf(u.release, "%u.%u.%u", &info->dwMajorVersion, &info->dwMinorVersion, &info->dwBuildNumber);
    info->dwPlatformId = VER_PLATFORM_WIN32_NT;
    if (size == sizeof(OSVERSIONINFOEXW)) info->wProductType = is_workstation() ? VER_NT_WORKSTATION : VER_NT_SERVER;
    return TRUE;
}
