/* Stand-in for the Windows DLL shfolder, built as libshfolder.so: only SHGetFolderPathA, the one
   member that delfile's Declare statements call. It maps the common CSIDL numbers to this
   machine's folders for the current user. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <sys/stat.h>

#define MAX_PATH 260
#define S_OK 0
#define S_FALSE 1
#define E_INVALIDARG ((int32_t)0x80070057)

/* Writes the folder of csidl into path, a MAX_PATH buffer. Returns the HRESULT, 32 bits as in
   Windows: S_OK, S_FALSE where the folder doesn't exist, or E_INVALIDARG for a CSIDL not in the
   table. */
int32_t SHGetFolderPathA(intptr_t owner, intptr_t csidl, intptr_t token, intptr_t flags, char *path)
{
    const char *home = getenv("HOME"), *below;
    struct stat st;

    switch (csidl) {
    case 0x05: /* Personal */
    case 0x28: /* Profile */
        below = "";
        break;
    case 0x1A: /* AppData */
        below = "/.config";
        break;
    case 0x1C: /* LocalAppData */
        below = "/.local/share";
        break;
    case 0x23: /* CommonAppData */
        home = "";
        below = "/usr/share";
        break;
    default:
        return E_INVALIDARG;
    }
    snprintf(path, MAX_PATH, "%s%s", home ? home : "", below);
    return stat(path, &st) == 0 && S_ISDIR(st.st_mode) ? S_OK : S_FALSE;
}
