/* Stand-in for the Windows window calls SetPropA and SetForegroundWindow of user32, which
   BExAnalyzer.vb declares. There are no windows here: Mono's dllmap in BExAnalyzer.exe.config
   points user32 to this library, and each call prints what it was asked and reports success. */
#include <stdio.h>

long long SetPropA(long long hwnd, const char *name, long long data) {
  printf("user32: SetProp %lld '%s' %lld\n", hwnd, name, data);
  fflush(stdout);
  return 1;
}

long long SetForegroundWindow(long long hwnd) {
  printf("user32: SetForegroundWindow %lld\n", hwnd);
  fflush(stdout);
  return 1;
}
