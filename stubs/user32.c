/* Stand-in for Windows' user32 (libuser32.so), so that KeyCodeBox runs on Linux under Mono.
 * This is not Windows: each export only hands its arguments to the function of the same name
 * in User32Stub.User32 (User32.vb, in User32Stub.dll beside this library), through the
 * embedding API that the running mono executable exports. The behaviour lives there. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <stdio.h>
#include <string.h>

typedef void *(*mono_fn)();
static void *stub_class;

static mono_fn mono(const char *name) { return (mono_fn)dlsym(RTLD_DEFAULT, name); }

/* Runs User32Stub.User32.name(args) and returns a pointer to its unboxed result, or NULL. */
static void *invoke(const char *name, int argc, void **argv)
{
    void *exc = NULL, *result;
    if (!stub_class) {
        Dl_info self;
        char path[4096];
        char *slash;
        dladdr((void *)invoke, &self);
        snprintf(path, sizeof path, "%s", self.dli_fname);
        slash = strrchr(path, '/');
        strcpy(slash ? slash + 1 : path, "User32Stub.dll");
        stub_class = mono("mono_class_from_name")(mono("mono_assembly_get_image")(
            mono("mono_domain_assembly_open")(mono("mono_domain_get")(), path)), "User32Stub", "User32");
    }
    result = mono("mono_runtime_invoke")(mono("mono_class_get_method_from_name")(stub_class, name, argc), NULL, argv, &exc);
    if (exc)
        mono("mono_print_unhandled_exception")(exc);
    return result ? mono("mono_object_unbox")(result) : NULL;
}

static int as_int(void *result) { return result ? *(int *)result : 0; }
static void *as_ptr(void *result) { return result ? *(void **)result : NULL; }

int GetFocus(void) { return as_int(invoke("GetFocus", 0, NULL)); }
int IsWindow(int hWnd) { void *a[] = { &hWnd }; return as_int(invoke("IsWindow", 1, a)); }
int GetKeyboardLayout(int idThread) { void *a[] = { &idThread }; return as_int(invoke("GetKeyboardLayout", 1, a)); }
int MapVirtualKeyExA(int uCode, int uMapType, int dwhkl)
{ void *a[] = { &uCode, &uMapType, &dwhkl }; return as_int(invoke("MapVirtualKeyExA", 3, a)); }
short VkKeyScanExA(unsigned char ch, int dwhkl)
{ void *a[] = { &ch, &dwhkl }; return (short)as_int(invoke("VkKeyScanExA", 2, a)); }
int ToAsciiEx(int uVirtKey, int uScanCode, void *lpKeyState, void *lpChar, int uFlags, int dwhkl)
{ void *a[] = { &uVirtKey, &uScanCode, &lpKeyState, &lpChar, &uFlags, &dwhkl }; return as_int(invoke("ToAsciiEx", 6, a)); }
int GetKeyNameTextA(int lParam, void *lpBuffer, int nSize)
{ void *a[] = { &lParam, &lpBuffer, &nSize }; return as_int(invoke("GetKeyNameTextA", 3, a)); }
int GetKeyboardState(void *lpKeyState) { void *a[] = { &lpKeyState }; return as_int(invoke("GetKeyboardState", 1, a)); }
void *SetWindowsHookExA(int idHook, void *lpfn, void *hMod, int dwThreadId)
{ void *a[] = { &idHook, &lpfn, &hMod, &dwThreadId }; return as_ptr(invoke("SetWindowsHookExA", 4, a)); }
int UnhookWindowsHookEx(void *hHook) { void *a[] = { &hHook }; return as_int(invoke("UnhookWindowsHookEx", 1, a)); }
void *CallNextHookEx(void *hHook, int nCode, void *wParam, void *lParam)
{ void *a[] = { &hHook, &nCode, &wParam, &lParam }; return as_ptr(invoke("CallNextHookEx", 4, a)); }
void keybd_event(unsigned char bVk, unsigned char bScan, int dwFlags, void *dwExtraInfo)
{ void *a[] = { &bVk, &bScan, &dwFlags, &dwExtraInfo }; invoke("keybd_event", 4, a); }
