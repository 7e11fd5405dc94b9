/* Stand-in for aygshell.dll's shell change notifications (SHChangeNotifyRegister, ...), which
 * 017_ProntoLib registers for media insertion. No medium is inserted or removed here: registration
 * is answered and no notification follows. */
#include <stdint.h>

int SHChangeNotifyRegister(intptr_t hwnd, void *entry) { return 1; }
int SHChangeNotifyDeregister(intptr_t hwnd) { return 1; }
void SHChangeNotifyFree(void *p) { }
