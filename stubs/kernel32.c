/* Stand-in for the Windows DLL kernel32, which is not on this machine: Mono looks up
   Lib "kernel32" as libkernel32.so. It exports the one function AlviRio declares,
   GetVolumeInformationA, and fills in only the serial number: the device number of the
   file system that holds the given root, or the current folder when the root is empty. */
#include <sys/stat.h>

int GetVolumeInformationA(const char *root, char *volumeName, int volumeNameSize,
                          unsigned int *serialNumber, unsigned int *maxComponentLength,
                          unsigned int *fileSystemFlags, char *fileSystemName, int fileSystemNameSize)
{
    struct stat info;
    if (stat(root && *root ? root : ".", &info) != 0)
        return 0;
    if (serialNumber)
        *serialNumber = (unsigned int)info.st_dev;
    return 1;
}
