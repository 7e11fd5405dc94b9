/* Stand-in for the device's coredll.dll: the functions the code declares, answering plain success
 * values. Other files of this folder add the message-queue and window-message functions. */
#include <stdint.h>

int SystemIdleTimerReset(void) { return 1; }
