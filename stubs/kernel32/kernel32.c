/* Stand-in for the five Windows kernel32 calls that the engine's device host and the Direct3D 12
   and DXGI stand-ins make (CreateEventW, SetEvent, WaitForSingleObject, WaitForSingleObjectEx,
   CloseHandle), written for this project. Windows has the real kernel32; elsewhere the test project builds this
   file as kernel32.dll.so beside its output, where .NET looks for "kernel32.dll". An event is set
   or not; a wait takes it when it is set (an auto-reset event clears again) and otherwise polls
   until the timeout. Nothing here queues APCs, so alertable waits behave as plain ones. */
#include <stdint.h>
#include <stdlib.h>
#include <time.h>

typedef struct { int manual_reset; int set; } event_t;

void *CreateEventW(void *attributes, int manual_reset, int initial_state, const uint16_t *name)
{
    event_t *event = calloc(1, sizeof *event);
    if (event) { event->manual_reset = manual_reset; event->set = initial_state != 0; }
    return event;
}

int CloseHandle(void *handle)
{
    free(handle);
    return 1;
}

int SetEvent(void *handle)
{
    __atomic_store_n(&((event_t *)handle)->set, 1, __ATOMIC_SEQ_CST);
    return 1;
}

static int take(event_t *event)
{
    if (event->manual_reset) return __atomic_load_n(&event->set, __ATOMIC_SEQ_CST);
    int expected = 1;
    return __atomic_compare_exchange_n(&event->set, &expected, 0, 0, __ATOMIC_SEQ_CST, __ATOMIC_SEQ_CST);
}

/* WAIT_OBJECT_0 is 0 and WAIT_TIMEOUT 0x102; INFINITE (0xFFFFFFFF) waits for good. */
uint32_t WaitForSingleObjectEx(void *handle, uint32_t milliseconds, int alertable)
{
    struct timespec tick = { 0, 1000000 };
    for (uint64_t waited = 0; !take(handle); waited++) {
        if (milliseconds != 0xFFFFFFFFu && waited >= milliseconds) return 0x102;
        nanosleep(&tick, NULL);
    }
    return 0;
}

uint32_t WaitForSingleObject(void *handle, uint32_t milliseconds)
{
    return WaitForSingleObjectEx(handle, milliseconds, 0);
}
