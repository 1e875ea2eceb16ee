/* Stand-in for the Windows kernel32 functions that the project calls, for Mono on Linux, which
 * loads this file built as libkernel32.so for "kernel32.dll". Not the Windows library. */
#include <stdio.h>
#include <stdlib.h>
#include <sys/statvfs.h>

typedef unsigned int DWORD;

/* The serial number of the volume that holds PathName is its file system id. */
int GetVolumeInformation(const char *PathName, char *VolumeNameBuffer, DWORD VolumeNameSize,
                         DWORD *VolumeSerialNumber, DWORD *MaximumComponentLength,
                         DWORD *FileSystemFlags, char *FileSystemNameBuffer, DWORD FileSystemNameSize)
{
    struct statvfs st;
    if (statvfs(PathName, &st) != 0)
        return 0;
    if (VolumeNameSize > 0)
        VolumeNameBuffer[0] = 0;
    if (FileSystemNameSize > 0)
        FileSystemNameBuffer[0] = 0;
    *VolumeSerialNumber = (DWORD)st.f_fsid;
    *MaximumComponentLength = (DWORD)st.f_namemax;
    *FileSystemFlags = 0;
    return 1;
}

/* The Windows version comes from the setting WINDOWS_VERSION, such as 5.1 or 6.0, packed as
 * Windows packs it: the major version in the low byte, the minor in the next. */
DWORD GetVersion(void)
{
    const char *setting = getenv("WINDOWS_VERSION");
    unsigned int major = 0, minor = 0;
    if (setting)
        sscanf(setting, "%u.%u", &major, &minor);
    return (major & 0xFF) | (minor & 0xFF) << 8;
}
