/* Stand-in for Windows' USER32.dll under Mono, which the samples load as libuser32.so through the
   dllmap of their App.config. Only SendMessage is called: it hands the message to the window
   procedure of hWnd on the calling thread and returns that procedure's result once it has run.
   Mono's internal NativeWindow.WndProc does that; it is reached through Mono's embedding API,
   which the mono executable exports. */
#include <stdint.h>
#include <stddef.h>

typedef struct _MonoImage MonoImage;
typedef struct _MonoClass MonoClass;
typedef struct _MonoMethod MonoMethod;
typedef struct _MonoObject MonoObject;

extern MonoImage *mono_image_loaded(const char *name);
extern MonoClass *mono_class_from_name(MonoImage *image, const char *name_space, const char *name);
extern MonoMethod *mono_class_get_method_from_name(MonoClass *klass, const char *name, int param_count);
extern MonoObject *mono_runtime_invoke(MonoMethod *method, void *obj, void **params, MonoObject **exc);
extern void *mono_object_unbox(MonoObject *obj);

intptr_t SendMessage(intptr_t hWnd, int msg, intptr_t wParam, intptr_t lParam)
{
    static MonoMethod *wnd_proc;
    void *args[4] = { &hWnd, &msg, &wParam, &lParam };
    MonoObject *exc = NULL, *ret;

    if (wnd_proc == NULL) {
        MonoImage *image = mono_image_loaded("System.Windows.Forms");
        MonoClass *klass = image ? mono_class_from_name(image, "System.Windows.Forms", "NativeWindow") : NULL;
        wnd_proc = klass ? mono_class_get_method_from_name(klass, "WndProc", 4) : NULL;
        if (wnd_proc == NULL) return 0;
    }
    ret = mono_runtime_invoke(wnd_proc, NULL, args, &exc);
    return (ret != NULL && exc == NULL) ? *(intptr_t *)mono_object_unbox(ret) : 0;
}
