/* Stand-in for the one kernel32.dll function that Form1 calls, built as libkernel32.so for
 * Mono: the last error that a failing call of the Service Control Manager stand-in left. */
#include <errno.h>

int GetLastError(void)
{
    return errno;
}
