/* Stand-in for the Windows kernel32 functions that the project calls, for Mono on Linux, which
 * loads this file built as libkernel32.so for "kernel32.dll". Not the Windows library. */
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
