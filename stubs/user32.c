/* Stand-in for Windows' USER32.dll under Mono, which the samples load as libuser32.so through the
   dllmap of their App.config. Only SendMessage is called. On the window's own thread it hands the
   message to the window procedure of hWnd there and returns that procedure's result once it has
   run. From any other thread it copies the text that wParam points to (the one caller passes an
   ANSI string and frees it when SendMessage returns), queues the copy, has the window's thread
   handle it through Control.BeginInvoke and returns 0 at once: the text is shown when the window's
   thread next runs its messages, and no thread waits for a window whose thread is waiting itself.
   Mono's internal NativeWindow.WndProc runs the procedure; it and the rest are reached through
   Mono's embedding API, which the mono executable exports. */
#include <stdint.h>
#include <stddef.h>
#include <stdlib.h>
#include <string.h>
#include <pthread.h>

typedef struct _MonoImage MonoImage;
typedef struct _MonoClass MonoClass;
typedef struct _MonoMethod MonoMethod;
typedef struct _MonoObject MonoObject;
typedef struct _MonoType MonoType;
typedef struct _MonoDomain MonoDomain;

extern MonoImage *mono_image_loaded(const char *name);
extern MonoClass *mono_class_from_name(MonoImage *image, const char *name_space, const char *name);
extern MonoMethod *mono_class_get_method_from_name(MonoClass *klass, const char *name, int param_count);
extern MonoObject *mono_runtime_invoke(MonoMethod *method, void *obj, void **params, MonoObject **exc);
extern void *mono_object_unbox(MonoObject *obj);
extern MonoDomain *mono_domain_get(void);
extern MonoType *mono_class_get_type(MonoClass *klass);
extern MonoObject *mono_type_get_object(MonoDomain *domain, MonoType *type);
extern uint32_t mono_gchandle_new(MonoObject *obj, int pinned);
extern MonoObject *mono_gchandle_get_target(uint32_t gchandle);

/* A message sent from another thread, waiting for the window's thread. */
typedef struct queued {
    struct queued *next;
    intptr_t hWnd, wParam, lParam;
    int msg;
} queued;

static queued *oldest, *newest;
static pthread_mutex_t queue_lock = PTHREAD_MUTEX_INITIALIZER;

static MonoClass *find_class(const char *image, const char *name_space, const char *name)
{
    MonoImage *loaded = mono_image_loaded(image);
    return loaded ? mono_class_from_name(loaded, name_space, name) : NULL;
}

static MonoMethod *find_method(const char *image, const char *name_space, const char *klass, const char *name, int param_count)
{
    MonoClass *found = find_class(image, name_space, klass);
    return found ? mono_class_get_method_from_name(found, name, param_count) : NULL;
}

/* Found once by find_members, before the first message is handled. */
static pthread_once_t found_once = PTHREAD_ONCE_INIT;
static MonoMethod *wnd_proc, *from_handle, *invoke_required, *begin_invoke;
static uint32_t handler;    /* GC handle of the ThreadStart delegate over handle_queued */

static intptr_t window_procedure(intptr_t hWnd, int msg, intptr_t wParam, intptr_t lParam)
{
    void *args[4] = { &hWnd, &msg, &wParam, &lParam };
    MonoObject *exc = NULL, *ret;

    if (wnd_proc == NULL) return 0;
    ret = mono_runtime_invoke(wnd_proc, NULL, args, &exc);
    return (ret != NULL && exc == NULL) ? *(intptr_t *)mono_object_unbox(ret) : 0;
}

/* Runs on the window's thread: handles every queued message, oldest first, and frees each. */
static void handle_queued(void)
{
    queued *q;

    for (;;) {
        pthread_mutex_lock(&queue_lock);
        q = oldest;
        if (q != NULL && (oldest = q->next) == NULL) newest = NULL;
        pthread_mutex_unlock(&queue_lock);
        if (q == NULL) return;
        window_procedure(q->hWnd, q->msg, q->wParam, q->lParam);
        free((void *)q->wParam);
        free(q);
    }
}

static void find_members(void)
{
    MonoMethod *make_delegate = find_method("mscorlib", "System.Runtime.InteropServices", "Marshal", "GetDelegateForFunctionPointer", 2);
    MonoClass *thread_start = find_class("mscorlib", "System.Threading", "ThreadStart");
    void *function = (void *)handle_queued;
    void *args[2] = { &function, NULL };
    MonoObject *exc = NULL;

    wnd_proc = find_method("System.Windows.Forms", "System.Windows.Forms", "NativeWindow", "WndProc", 4);
    invoke_required = find_method("System.Windows.Forms", "System.Windows.Forms", "Control", "get_InvokeRequired", 0);
    begin_invoke = find_method("System.Windows.Forms", "System.Windows.Forms", "Control", "BeginInvoke", 1);
    from_handle = find_method("System.Windows.Forms", "System.Windows.Forms", "Control", "FromHandle", 1);
    if (make_delegate == NULL || thread_start == NULL) return;
    args[1] = mono_type_get_object(mono_domain_get(), mono_class_get_type(thread_start));
    handler = mono_gchandle_new(mono_runtime_invoke(make_delegate, NULL, args, &exc), 0);
}

intptr_t SendMessage(intptr_t hWnd, int msg, intptr_t wParam, intptr_t lParam)
{
    void *args[1] = { &hWnd };
    MonoObject *exc = NULL, *control = NULL, *required = NULL;
    queued *q;

    pthread_once(&found_once, find_members);
    if (from_handle != NULL) control = mono_runtime_invoke(from_handle, NULL, args, &exc);
    if (control != NULL && exc == NULL) required = mono_runtime_invoke(invoke_required, control, NULL, &exc);
    if (required == NULL || exc != NULL || !*(uint8_t *)mono_object_unbox(required))
        return window_procedure(hWnd, msg, wParam, lParam);

    q = malloc(sizeof *q);
    q->next = NULL;
    q->hWnd = hWnd;
    q->msg = msg;
    q->wParam = (intptr_t)strdup((const char *)wParam);
    q->lParam = lParam;
    pthread_mutex_lock(&queue_lock);
    if (newest != NULL) newest->next = q;
    else oldest = q;
    newest = q;
    pthread_mutex_unlock(&queue_lock);

    args[0] = mono_gchandle_get_target(handler);
    mono_runtime_invoke(begin_invoke, control, args, &exc);
    return 0;
}
