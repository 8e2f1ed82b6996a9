/* Stand-in for the Windows window calls SetPropA and SetForegroundWindow of user32, which
   BExAnalyzer.vb declares. There are no windows here: Mono's dllmap in BExAnalyzer.exe.config
   points user32 to this library, and each call prints what it was asked and reports success. */
#include <stdio.h>

int SetPropA(long hwnd, const char *name, long data) {
  printf("user32: SetProp %ld '%s' %ld\n", hwnd, name, data);
  fflush(stdout);
  return 1;
}

int SetForegroundWindow(long hwnd) {
  printf("user32: SetForegroundWindow %ld\n", hwnd);
  fflush(stdout);
  return 1;
}
