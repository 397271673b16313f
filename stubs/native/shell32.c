/* Stand-in for the Windows shell32.dll under Mono: SHGetSpecialFolderPathA, answering from this
 * machine's folders. The user's folders live under $HOME; the folders common to all users are the
 * ones a Linux desktop shares: the start menu is /usr/share/applications, the common desktop
 * /etc/skel/Desktop. A folder that is missing is made, as Windows always has them. */
#include <stdio.h>
#include <stdlib.h>
#include <sys/stat.h>

int SHGetSpecialFolderPathA(void *hwnd, char *path, int csidl, int create)
{
    const char *home = getenv("HOME");
    char buf[1024];
    struct stat st;
    if (!home) home = "/root";
    switch (csidl & 0xFF) {
    case 0x00: case 0x10: snprintf(buf, sizeof buf, "%s/Desktop", home); break;          /* DESKTOP(DIRECTORY) */
    case 0x05: snprintf(buf, sizeof buf, "%s/Documents", home); break;                    /* PERSONAL */
    case 0x1A: snprintf(buf, sizeof buf, "%s/.config", home); break;                      /* APPDATA */
    case 0x16: case 0x17: snprintf(buf, sizeof buf, "/usr/share/applications"); break;  /* COMMON_STARTMENU, COMMON_PROGRAMS */
    case 0x19: snprintf(buf, sizeof buf, "/etc/skel/Desktop"); break;                    /* COMMON_DESKTOPDIRECTORY */
    case 0x23: snprintf(buf, sizeof buf, "/usr/share"); break;                           /* COMMON_APPDATA */
    default: path[0] = 0; return 0;
    }
    /* on Windows these folders always exist */
    if (stat(buf, &st) != 0 && mkdir(buf, 0755) != 0) { path[0] = 0; return 0; }
    snprintf(path, 260, "%s", buf);
    return 1;
}
