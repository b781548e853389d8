/*
 * Stand-in for Windows' kernel32.dll, which can't be had here: only SetThreadExecutionState,
 * which the display wake request calls. Like Windows, it keeps each calling thread's execution
 * state, changes it only when ES_CONTINUOUS is given, and returns the previous state. Each change
 * is written to standard error, so a run shows when the display is asked to stay awake.
 */
#include <stdint.h>
#include <stdio.h>

#define ES_CONTINUOUS 0x80000000u

static __thread uint32_t thread_state = ES_CONTINUOUS;

__attribute__((visibility("default"))) uint32_t SetThreadExecutionState(uint32_t flags) {
    uint32_t previous = thread_state;
    if ((flags & ES_CONTINUOUS) && flags != previous) {
        thread_state = flags;
        fprintf(stderr, "kernel32 stand-in: thread execution state 0x%08x -> 0x%08x\n", previous, flags);
    }
    return previous;
}
