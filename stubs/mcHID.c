/* Stand-in for mcHID.dll, the clock's USB HID library, and for the clock behind it: a Windows
 * DLL and a device that can't be had here. The clock is plugged in while the file named by the
 * environment variable MCHID_CLOCK exists; the letters V, C and S in it are the volt/OAT, control
 * and select buttons held. Each pair of display reports is printed to standard output as a line.
 * Messages reach the window through Mono's XplatUI.PostMessage, called through Mono's embedding
 * functions, which the mono executable exports. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <unistd.h>

typedef struct _MonoImage MonoImage;
typedef struct _MonoClass MonoClass;
typedef struct _MonoMethod MonoMethod;
typedef struct _MonoObject MonoObject;
extern MonoImage *mono_image_loaded(const char *name);
extern MonoClass *mono_class_from_name(MonoImage *image, const char *name_space, const char *name);
extern MonoMethod *mono_class_get_method_from_name(MonoClass *klass, const char *name, int param_count);
extern MonoObject *mono_runtime_invoke(MonoMethod *method, void *obj, void **params, MonoObject **exc);

enum { WM_HID_EVENT = 32968, PLUGGED = 1, UNPLUGGED = 2, READ_READY = 4 };
enum { CLOCK = 1, VENDOR_ID = 0xD59, PRODUCT_ID = 0x2A8 };

static intptr_t window;
static int plugged, notify;
static char display[12];

static const char *clock_file(void)
{
    const char *name = getenv("MCHID_CLOCK");
    return name && access(name, F_OK) == 0 ? name : NULL;
}

static void post(intptr_t event)
{
    static MonoMethod *post_message;
    if (!post_message) {
        MonoClass *xplat = mono_class_from_name(mono_image_loaded("System.Windows.Forms"), "System.Windows.Forms", "XplatUI");
        post_message = mono_class_get_method_from_name(xplat, "PostMessage", 4);
    }
    int32_t msg = WM_HID_EVENT;
    intptr_t handle = CLOCK;
    void *args[] = { &window, &msg, &event, &handle };
    MonoObject *exc = NULL;
    mono_runtime_invoke(post_message, NULL, args, &exc);
}

int hidConnect(intptr_t host_window)
{
    window = host_window;
    notify = 0;
    plugged = clock_file() != NULL;
    if (plugged)
        post(PLUGGED);
    return 1;
}

int hidGetVendorID(int handle) { return handle == CLOCK ? VENDOR_ID : 0; }

int hidGetProductID(int handle) { return handle == CLOCK ? PRODUCT_ID : 0; }

void hidSetReadNotify(int handle, int value)
{
    if (handle == CLOCK)
        notify = value;
}

/* Byte 4 holds the buttons, active low: bit 0 volt/OAT, bit 1 control, bit 2 select. */
int hidRead(int handle, uint8_t *data)
{
    const char *name = clock_file();
    FILE *f = handle == CLOCK && name ? fopen(name, "r") : NULL;
    memset(data, 0, 8);
    data[4] = 0xFF;
    for (int c; f && (c = fgetc(f)) != EOF;)
        data[4] &= c == 'V' ? ~1 : c == 'C' ? ~2 : c == 'S' ? ~4 : 0xFF;
    if (f)
        fclose(f);
    return f != NULL;
}

/* data[0] is the report number; data[1] starts the text, data[2] is the command. */
int hidWriteEx(int vendor_id, int product_id, uint8_t *data)
{
    if (vendor_id != VENDOR_ID || product_id != PRODUCT_ID || !plugged)
        return 0;
    if (!clock_file()) {
        plugged = 0;
        post(UNPLUGGED);
        return 0;
    }
    if (data[2] == 0x41 && notify) {
        post(READ_READY);
    } else if (data[2] == 1) {
        memcpy(display, data + 3, 5);
    } else if (data[2] == 2) {
        memcpy(display + 5, data + 3, 6);
        for (int i = 0; i < 11; i++)
            putchar(display[i] ? display[i] : ' ');
        putchar('\n');
        fflush(stdout);
    }
    return 1;
}
