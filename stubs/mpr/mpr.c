/* Stand-in for Windows' mpr.dll, built as libmpr.so beside SetupNETPolicy.exe so that Mono's
   DllImport("mpr.dll") finds it. It holds the one member that MUncPath calls,
   WNetGetUniversalName, for REMOTE_NAME_INFO_LEVEL: a path on a share mounted from //server/share
   is named by that share, as Windows names a path on a mapped drive. */
#include <stdio.h>
#include <string.h>

#define ERROR_MORE_DATA 234
#define ERROR_NOT_CONNECTED 2250

typedef struct {
    char *lpUniversalName;
    char *lpConnectionName;
    char *lpRemainingPath;
} REMOTE_NAME_INFO;

int WNetGetUniversalName(const char *lpLocalPath, int dwInfoLevel, void *lpBuffer, int *lpBufferSize)
{
    char source[4096], dir[4096], share[4096] = "";
    size_t best = 0;
    FILE *mounts = fopen("/proc/self/mounts", "r");

    if (mounts == NULL)
        return ERROR_NOT_CONNECTED;
    /* The longest mount point that begins the path, ending where one of its folders ends, holds it. */
    while (fscanf(mounts, "%4095s %4095s %*[^\n]", source, dir) == 2) {
        size_t length = strlen(dir);
        if (length >= best && strncmp(lpLocalPath, dir, length) == 0
            && (length == 1 || lpLocalPath[length] == '/' || lpLocalPath[length] == '\0')) {
            best = length;
            strcpy(share, source);
        }
    }
    fclose(mounts);
    if (strncmp(share, "//", 2) != 0)
        return ERROR_NOT_CONNECTED;

    const char *rest = lpLocalPath + (best == 1 ? 0 : best);
    size_t shareLength = strlen(share), restLength = strlen(rest);
    int needed = (int)(sizeof(REMOTE_NAME_INFO) + 2 * shareLength + 2 * restLength + 3);
    if (*lpBufferSize < needed) {
        *lpBufferSize = needed;
        return ERROR_MORE_DATA;
    }
    REMOTE_NAME_INFO *info = lpBuffer;
    info->lpUniversalName = (char *)(info + 1);
    sprintf(info->lpUniversalName, "%s%s", share, rest);
    info->lpConnectionName = info->lpUniversalName + shareLength + restLength + 1;
    strcpy(info->lpConnectionName, share);
    info->lpRemainingPath = info->lpConnectionName + shareLength + 1;
    strcpy(info->lpRemainingPath, rest);
    return 0;
}
