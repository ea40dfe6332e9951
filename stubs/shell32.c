/* Stand-in for shell32.dll, which Linux does not have: only the SHGetFolderPath that Utils.vb
   imports. CSIDL_COMMON_DOCUMENTS is the Documents folder under %PUBLIC%, as on Windows; every
   other folder, or an unset PUBLIC, fails with E_INVALIDARG.
   Build: gcc -shared -fPIC -o libshell32.so shell32.c */
#include <stdio.h>
#include <stdlib.h>

#define CSIDL_COMMON_DOCUMENTS 0x2E
#define MAX_PATH 260

int SHGetFolderPath(void *hwndOwner, int nFolder, void *hToken, int dwFlags, char *pszPath)
{
    const char *publicDir = getenv("PUBLIC");
    if (nFolder != CSIDL_COMMON_DOCUMENTS || publicDir == NULL || *publicDir == '\0')
        return (int)0x80070057;
    if (snprintf(pszPath, MAX_PATH, "%s/Documents", publicDir) >= MAX_PATH)
        return (int)0x80070057;
    return 0;
}
