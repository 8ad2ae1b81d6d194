/*
 * Stand-in for Kernel32's GetLongPathName (a Windows DLL), which FarNetPlugin.GetLongName calls.
 * FarNet.dll.config maps Kernel32.dll to this library under Mono. Linux has no short names, so an
 * existing path's long name is the path itself. It returns the length copied without the
 * terminator, the size needed (terminator included) when the buffer is too short, and 0 when the
 * path does not exist.
 */
#include <string.h>
#include <unistd.h>

int GetLongPathName(const char *shortPath, char *longPath, int bufferLength)
{
	int length = (int)strlen(shortPath);
	if (access(shortPath, F_OK) != 0)
		return 0;
	if (length + 1 > bufferLength)
		return length + 1;
	memcpy(longPath, shortPath, length + 1);
	return length;
}
