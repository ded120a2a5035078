/* Stand-in for Windows' user32.dll: ExitWindowsEx, which ShutdownUtil calls. The machine's own
 * log-off and power control is not rebuilt: nothing is shut down. The call is recorded as one line,
 * appended to the file that EXITWINDOWSEX_LOG names (else written to standard error), and succeeds.
 * Built as libuser32.so for Mono. */
#include <stdio.h>
#include <stdlib.h>

int ExitWindowsEx(unsigned int flags, unsigned int reserved)
{
    const char *path = getenv("EXITWINDOWSEX_LOG");
    FILE *f = path ? fopen(path, "a") : NULL;
    fprintf(f ? f : stderr, "ExitWindowsEx flags=%u reserved=%u\n", flags, reserved);
    if (f) fclose(f);
    return 1;
}
