/* Stand-in for kernel32 (Windows), with the one call that a job reaches: Sleep, which OCROneJob's
 * polling loop makes. */
#include <unistd.h>

void Sleep(int milliseconds) {
    usleep((useconds_t)milliseconds * 1000);
}
