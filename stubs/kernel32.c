/*
 * Stand-in for the few kernel32.dll calls that RawDiskWriter makes, for Linux, where there is no
 * kernel32 and no raw SD card. The volume \\.\X: is the card image file X.img in the current
 * directory; reads and writes go to that file for real. Failures leave errno set, which
 * Marshal.GetLastWin32Error reports. The test project builds it as libkernel32.dll.so.
 */
#include <fcntl.h>
#include <errno.h>
#include <stdint.h>
#include <string.h>
#include <sys/stat.h>
#include <unistd.h>

#define IOCTL_DISK_GET_LENGTH_INFO 0x7405Cu
#define FSCTL_LOCK_VOLUME 0x90018u
#define FSCTL_UNLOCK_VOLUME 0x9001Cu
#define FSCTL_DISMOUNT_VOLUME 0x90020u

/* Opens \\.\X: as X.img for reading and writing; -1 (INVALID_HANDLE_VALUE) when it can't. */
intptr_t CreateFile(const char *name, uint32_t access, uint32_t share, void *security,
                    uint32_t disposition, int32_t flags, void *template_file)
{
    char image[] = "?.img";
    if (strncmp(name, "\\\\.\\", 4) != 0 || name[4] == '\0' || strcmp(name + 5, ":") != 0) {
        errno = ENOENT;
        return -1;
    }
    image[0] = name[4];
    return open(image, O_RDWR);
}

/* The only move method RawDiskWriter uses is FILE_BEGIN. */
int32_t SetFilePointerEx(intptr_t handle, int64_t distance, int64_t *new_position, uint32_t method)
{
    off_t position = lseek((int)handle, (off_t)distance, SEEK_SET);
    if (position < 0)
        return 0;
    *new_position = position;
    return 1;
}

int32_t ReadFile(intptr_t handle, uint8_t *buffer, int32_t count, int32_t *read_count, void *overlapped)
{
    ssize_t done = read((int)handle, buffer, (size_t)count);
    *read_count = done < 0 ? 0 : (int32_t)done;
    return done >= 0;
}

int32_t WriteFile(intptr_t handle, const uint8_t *buffer, int32_t count, int32_t *written, void *overlapped)
{
    ssize_t done = write((int)handle, buffer, (size_t)count);
    *written = done < 0 ? 0 : (int32_t)done;
    return done >= 0;
}

/* Answers the length query with the image's size; locking and dismounting always succeed. */
int32_t DeviceIoControl(intptr_t handle, uint32_t code, void *in, uint32_t in_size,
                        void *out, uint32_t out_size, uint32_t *returned, void *overlapped)
{
    struct stat info;
    *returned = 0;
    switch (code) {
    case IOCTL_DISK_GET_LENGTH_INFO:
        if (fstat((int)handle, &info) != 0)
            return 0;
        *(int64_t *)out = info.st_size;
        *returned = sizeof(int64_t);
        return 1;
    case FSCTL_LOCK_VOLUME:
    case FSCTL_UNLOCK_VOLUME:
    case FSCTL_DISMOUNT_VOLUME:
        return 1;
    default:
        errno = EINVAL;
        return 0;
    }
}

int32_t CloseHandle(intptr_t handle)
{
    return close((int)handle) == 0;
}
