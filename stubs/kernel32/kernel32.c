/* Stand-in for the one kernel32 function TalteNex calls (IsDebuggerPresent, src/NativeMethods.vb),
   for Linux under Mono, where kernel32 does not exist. Mono's dllmap (src/App.config) points
   "kernel32.dll" at this library. It answers from the process's own status: 1 when a tracer
   (a native debugger) is attached, else 0. */
#include <stdio.h>
#include <string.h>
#include <stdlib.h>

int IsDebuggerPresent(void)
{
    char line[256];
    int traced = 0;
    FILE *f = fopen("/proc/self/status", "r");
    if (f == NULL)
        return 0;
    while (fgets(line, sizeof line, f) != NULL) {
        if (strncmp(line, "TracerPid:", 10) == 0) {
            traced = atoi(line + 10) != 0;
            break;
        }
    }
    fclose(f);
    return traced;
}
