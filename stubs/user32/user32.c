/* Stand-in for the keyboard-hook calls of Windows' user32.dll (SetWindowsHookEx, CallNextHookEx,
   UnhookWindowsHookEx, GetKeyState), for machines without Windows. Built into libuser32.so, where
   Mono finds it for "user32.dll". PressKey is the stand-in's own call, for the host program and the
   tests: it presses a key with modifiers held, as a user would. */
#include <stdint.h>

typedef intptr_t (*HOOKPROC)(int code, intptr_t wParam, intptr_t lParam);

#define MAX_HOOKS 64
#define VK_SHIFT 0x10
#define VK_CONTROL 0x11
#define VK_MENU 0x12

static HOOKPROC hooks[MAX_HOOKS]; /* a hook's handle is its index + 1; the newest comes last */
static int hookCount;
static int held[256];

intptr_t SetWindowsHookEx(int idHook, HOOKPROC lpfn, void *hMod, unsigned int dwThreadId)
{
    if (hookCount == MAX_HOOKS) return 0;
    hooks[hookCount] = lpfn;
    return ++hookCount;
}

int UnhookWindowsHookEx(intptr_t hhk)
{
    if (hhk < 1 || hhk > hookCount || !hooks[hhk - 1]) return 0;
    hooks[hhk - 1] = 0;
    return 1;
}

/* Windows walks the chain from the newest hook to the oldest. */
static intptr_t CallFrom(int index, int code, intptr_t wParam, intptr_t lParam)
{
    for (int i = index; i >= 0; i--)
        if (hooks[i]) return hooks[i](code, wParam, lParam);
    return 0;
}

intptr_t CallNextHookEx(intptr_t hhk, int nCode, intptr_t wParam, intptr_t lParam)
{
    return CallFrom((int)hhk - 2, nCode, wParam, lParam);
}

short GetKeyState(int nVirtKey)
{
    return held[nVirtKey & 0xFF] ? (short)0x8000 : 0;
}

/* modifiers: 1 Ctrl, 2 Shift, 4 Alt. The key goes down (code 0, wParam the virtual-key code, lParam
   with a repeat count of 1 and bit 31 clear) while GetKeyState reports the modifiers as held.
   Returns 1 where a hook swallowed the key. */
int PressKey(int vk, int modifiers)
{
    held[VK_CONTROL] = modifiers & 1;
    held[VK_SHIFT] = modifiers & 2;
    held[VK_MENU] = modifiers & 4;
    intptr_t swallowed = CallFrom(hookCount - 1, 0, vk, 1);
    held[VK_CONTROL] = held[VK_SHIFT] = held[VK_MENU] = 0;
    return swallowed != 0;
}
