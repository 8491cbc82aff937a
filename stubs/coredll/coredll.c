/*
 * Stand-in for coredll, the system library of the Windows CE device that WlanRSSI runs on. It gives
 * the parts of the device that the program calls:
 * - LocalAlloc and LocalFree, with blocks below 2 GiB, as the program keeps pointers in 32 bits;
 * - the NDISUIO driver "UIO1:", over this machine's net/dev and net/wireless in /proc, or in the
 *   folder that WLANRSSI_PROC names, read afresh on each query;
 * - the shell's tray icon and popup menu, printed to stdout, and the window that MessageWindow
 *   creates, to which lines on stdin send the taps and the menu choices.
 */
#include <pthread.h>
#include <stdarg.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/mman.h>
#include <unistd.h>

#define ERROR_FILE_NOT_FOUND 2
#define ERROR_INVALID_HANDLE 6
#define ERROR_NOT_ENOUGH_MEMORY 8
#define ERROR_NOT_SUPPORTED 50
#define ERROR_INSUFFICIENT_BUFFER 122
#define ERROR_NO_MORE_ITEMS 259

#define IOCTL_NDISUIO_QUERY_OID_VALUE 0x120804
#define IOCTL_NDISUIO_QUERY_BINDING 0x12080C
#define OID_GEN_PHYSICAL_MEDIUM 0x10202
#define OID_802_11_RSSI 0xD010206
#define NDIS_PHYSICAL_MEDIUM_UNSPECIFIED 0
#define NDIS_PHYSICAL_MEDIUM_WIRELESS_LAN 1

#define NIM_ADD 0
#define NIM_MODIFY 1
#define NIM_DELETE 2
#define NIF_MESSAGE 1
#define NIF_ICON 2
#define NIF_TIP 4
#define MF_BYPOSITION 0x400
#define WM_COMMAND 0x111
#define WM_LBUTTONDOWN 0x201

#define UIO_HANDLE 0x100
#define FIRST_WINDOW 0x10000
#define LIMIT 16

static __thread int last_error;
static int uio_open;

static int fail(int error)
{
    last_error = error;
    return 0;
}

static void say(const char *format, ...)
{
    va_list args;
    va_start(args, format);
    vprintf(format, args);
    va_end(args);
    fflush(stdout);
}

int GetLastError(void)
{
    return last_error;
}

/* Memory: each block is a mapping of its own, placed at the lowest free address from 256 MiB. */

void *LocalAlloc(int flags, int bytes)
{
    size_t page = (size_t)sysconf(_SC_PAGESIZE);
    size_t size = ((size_t)bytes + 16 + page - 1) / page * page;
    for (uintptr_t at = 0x10000000; at + size <= 0x80000000u; at += size) {
        char *block = mmap((void *)at, size, PROT_READ | PROT_WRITE, MAP_PRIVATE | MAP_ANONYMOUS, -1, 0);
        if (block == MAP_FAILED)
            break;
        if ((uintptr_t)block == at) {
            *(size_t *)block = size;
            return block + 16;
        }
        munmap(block, size);
    }
    fail(ERROR_NOT_ENOUGH_MEMORY);
    return NULL;
}

void *LocalFree(char *memory)
{
    if (memory)
        munmap(memory - 16, *(size_t *)(memory - 16));
    return NULL;
}

/* The NDISUIO driver. */

static FILE *open_net(const char *file)
{
    const char *root = getenv("WLANRSSI_PROC");
    char path[4096];
    snprintf(path, sizeof path, "%s/net/%s", root && *root ? root : "/proc", file);
    return fopen(path, "r");
}

/* Finds the interface with the given index in net/dev or net/wireless (index -1: the one named
 * name). Copies its name to name and returns its line after the colon, or NULL. */
static char *find_interface(const char *file, int index, char *name, char *line)
{
    FILE *net = open_net(file);
    char *found = NULL;
    for (int count = 0; net && !found && fgets(line, 512, net);) {
        char *colon = strchr(line, ':');
        if (!colon)
            continue;
        *colon = 0;
        char *start = line + strspn(line, " ");
        if (index < 0 ? strcmp(start, name) == 0 : count++ == index) {
            strcpy(name, start);
            found = colon + 1;
        }
    }
    if (net)
        fclose(net);
    return found;
}

int CreateFile(const char *name, int access, int share, int security, int disposition, int flags, int template)
{
    if (strcmp(name, "UIO1:") != 0) {
        fail(ERROR_FILE_NOT_FOUND);
        return -1;
    }
    uio_open = 1;
    say("driver UIO1: opened\n");
    return UIO_HANDLE;
}

int CloseHandle(int handle)
{
    if (handle != UIO_HANDLE || !uio_open)
        return fail(ERROR_INVALID_HANDLE);
    uio_open = 0;
    say("driver UIO1: closed\n");
    return 1;
}

int DeviceIoControl(int handle, int code, unsigned char *in, int in_size, unsigned char *out, int out_size,
                    int *returned, void *overlapped)
{
    char name[256] = "", line[512];
    int32_t word[3];
    if (handle != UIO_HANDLE || !uio_open)
        return fail(ERROR_INVALID_HANDLE);
    if (in_size < 8 || out_size < 12)
        return fail(ERROR_INSUFFICIENT_BUFFER);
    memcpy(word, in, 8);
    if (code == IOCTL_NDISUIO_QUERY_BINDING) {
        /* In: the binding index at 0. Out: the name's offset at 4, its bytes with the NUL at 8. */
        if (!find_interface("dev", word[0], name, line))
            return fail(ERROR_NO_MORE_ITEMS);
        int length = (int)(strlen(name) + 1) * 2;
        if (out_size < 12 + length)
            return fail(ERROR_INSUFFICIENT_BUFFER);
        word[1] = 12;
        word[2] = length;
        memcpy(out, word, 12);
        for (int i = 0; i < length / 2; i++) {
            uint16_t c = (unsigned char)name[i];
            memcpy(out + 12 + 2 * i, &c, 2);
        }
        *returned = 12 + length;
        return 1;
    }
    if (code != IOCTL_NDISUIO_QUERY_OID_VALUE)
        return fail(ERROR_NOT_SUPPORTED);
    /* In: the OID at 0 and a 32-bit pointer to the UTF-16 device name at 4. Out: the data at 8. */
    const uint16_t *wide = (const uint16_t *)(uintptr_t)(uint32_t)word[1];
    for (int i = 0; wide[i] && i < 255; i++)
        name[i] = wide[i] < 128 ? (char)wide[i] : '?';
    char *wireless = find_interface("wireless", -1, name, line);
    char *level_text, *end;
    int32_t value;
    if (word[0] == OID_GEN_PHYSICAL_MEDIUM && (wireless || find_interface("dev", -1, name, line))) {
        value = wireless ? NDIS_PHYSICAL_MEDIUM_WIRELESS_LAN : NDIS_PHYSICAL_MEDIUM_UNSPECIFIED;
    } else if (word[0] == OID_802_11_RSSI && wireless) {
        /* net/wireless: status, link quality, then the level in dBm. */
        strtol(wireless, &level_text, 16);
        strtod(level_text, &level_text);
        value = (int32_t)strtod(level_text, &end);
        if (end == level_text)
            return fail(ERROR_NOT_SUPPORTED);
    } else {
        return fail(ERROR_NOT_SUPPORTED);
    }
    memcpy(out + 8, &value, 4);
    *returned = 12;
    return 1;
}

/* Windows, registered messages and the shell. */

typedef void (*WindowProc)(int message, intptr_t wparam, intptr_t lparam);

typedef struct {
    int cbSize;
    void *hWnd;
    int uID;
    int uFlags;
    int uCallbackMessage;
    void *hIcon;
} NOTIFYICONDATA;

typedef struct {
    int used, count;
    intptr_t ids[LIMIT];
    char texts[LIMIT][256];
} Menu;

static WindowProc windows[LIMIT];
static int window_count;
static char messages[LIMIT][256];
static int message_count;
static NOTIFYICONDATA tray;
static int tray_shown;
static Menu menus[LIMIT];
static Menu *volatile open_menu;
static void *menu_owner;

void *CreateMessageWindow(WindowProc proc)
{
    if (window_count == LIMIT)
        return NULL;
    windows[window_count] = proc;
    return (void *)(intptr_t)(FIRST_WINDOW + window_count++);
}

static void send_message(void *window, int message, intptr_t wparam, intptr_t lparam)
{
    intptr_t index = (intptr_t)window - FIRST_WINDOW;
    if (index >= 0 && index < window_count)
        windows[index](message, wparam, lparam);
}

int RegisterWindowMessage(const char *name)
{
    int i = 0;
    while (i < message_count && strcmp(messages[i], name) != 0)
        i++;
    if (i == LIMIT)
        return fail(ERROR_NOT_SUPPORTED);
    if (i == message_count)
        snprintf(messages[message_count++], 256, "%s", name);
    return 0xC000 + i;
}

static void to_utf8(const uint16_t *wide, int length, char *text)
{
    for (int i = 0; i < length && wide[i]; i++) {
        uint32_t c = wide[i];
        if (c >= 0xD800 && c < 0xDC00 && i + 1 < length && wide[i + 1] >= 0xDC00 && wide[i + 1] < 0xE000)
            c = 0x10000 + ((c - 0xD800) << 10) + (wide[++i] - 0xDC00);
        if (c < 0x80) {
            *text++ = (char)c;
        } else if (c < 0x800) {
            *text++ = (char)(0xC0 | c >> 6);
            *text++ = (char)(0x80 | (c & 0x3F));
        } else if (c < 0x10000) {
            *text++ = (char)(0xE0 | c >> 12);
            *text++ = (char)(0x80 | (c >> 6 & 0x3F));
            *text++ = (char)(0x80 | (c & 0x3F));
        } else {
            *text++ = (char)(0xF0 | c >> 18);
            *text++ = (char)(0x80 | (c >> 12 & 0x3F));
            *text++ = (char)(0x80 | (c >> 6 & 0x3F));
            *text++ = (char)(0x80 | (c & 0x3F));
        }
    }
    *text = 0;
}

/* Lines on stdin: "tap" taps the tray icon; while a menu is open, an item's number chooses it and
 * any other line closes it. */
static void *read_input(void *unused)
{
    char line[256];
    while (fgets(line, sizeof line, stdin)) {
        line[strcspn(line, "\r\n")] = 0;
        Menu *menu = open_menu;
        if (menu) {
            char *end;
            long item = strtol(line, &end, 10);
            open_menu = NULL;
            if (*line && !*end && item >= 1 && item <= menu->count)
                send_message(menu_owner, WM_COMMAND, menu->ids[item - 1], 0);
            else
                say("menu closed\n");
        } else if (strcmp(line, "tap") == 0 && tray_shown) {
            send_message(tray.hWnd, tray.uCallbackMessage, 0, WM_LBUTTONDOWN);
        }
    }
    return NULL;
}

int Shell_NotifyIcon(int message, NOTIFYICONDATA *data)
{
    static const char *names[] = {"add", "modify", "delete"};
    static int reading;
    char change[1024] = "";
    if (message < NIM_ADD || message > NIM_DELETE || (message == NIM_ADD) == tray_shown)
        return fail(ERROR_NOT_SUPPORTED);
    if (message != NIM_ADD && (data->hWnd != tray.hWnd || data->uID != tray.uID))
        return fail(ERROR_NOT_SUPPORTED);
    if (message == NIM_DELETE) {
        tray_shown = 0;
        say("tray delete\n");
        return 1;
    }
    if (message == NIM_ADD) {
        tray.hWnd = data->hWnd;
        tray.uID = data->uID;
        tray_shown = 1;
    }
    if (data->uFlags & NIF_MESSAGE)
        tray.uCallbackMessage = data->uCallbackMessage;
    if (data->uFlags & NIF_ICON) {
        tray.hIcon = data->hIcon;
        snprintf(change, sizeof change, " icon %p", data->hIcon);
    }
    if (data->uFlags & NIF_TIP) {
        /* The tip's UTF-16 text follows the fixed part, within cbSize. */
        char text[512];
        int room = (data->cbSize - (int)sizeof *data) / 2;
        to_utf8((const uint16_t *)(data + 1), room < 127 ? room : 127, text);
        size_t used = strlen(change);
        snprintf(change + used, sizeof change - used, "%s tip \"%s\"", used ? "," : "", text);
    }
    say("tray %s:%s\n", names[message], change);
    if (!reading) {
        pthread_t thread;
        reading = pthread_create(&thread, NULL, read_input, NULL) == 0;
    }
    return 1;
}

void *DestroyIcon(void *icon)
{
    return (void *)1;
}

static Menu *find_menu(intptr_t handle)
{
    return handle >= 1 && handle <= LIMIT && menus[handle - 1].used ? &menus[handle - 1] : NULL;
}

void *CreatePopupMenu(void)
{
    for (int i = 0; i < LIMIT; i++) {
        if (!menus[i].used) {
            menus[i].used = 1;
            menus[i].count = 0;
            return (void *)(intptr_t)(i + 1);
        }
    }
    fail(ERROR_NOT_SUPPORTED);
    return NULL;
}

int InsertMenu(int handle, int position, int flags, intptr_t id, const uint16_t *text)
{
    Menu *menu = find_menu(handle);
    if (!menu || menu->count == LIMIT || !(flags & MF_BYPOSITION))
        return fail(ERROR_NOT_SUPPORTED);
    int at = position < 0 || position > menu->count ? menu->count : position;
    memmove(&menu->ids[at + 1], &menu->ids[at], (menu->count - at) * sizeof menu->ids[0]);
    memmove(menu->texts[at + 1], menu->texts[at], (menu->count - at) * sizeof menu->texts[0]);
    menu->ids[at] = id;
    to_utf8(text, 63, menu->texts[at]);
    menu->count++;
    return 1;
}

int DestroyMenu(intptr_t handle)
{
    Menu *menu = find_menu(handle);
    if (!menu)
        return fail(ERROR_NOT_SUPPORTED);
    if (open_menu == menu)
        open_menu = NULL;
    menu->used = 0;
    say("menu destroyed\n");
    return 1;
}

int TrackPopupMenuEx(intptr_t handle, int flags, int x, int y, void *owner, void *params)
{
    Menu *menu = find_menu(handle);
    if (!menu)
        return fail(ERROR_NOT_SUPPORTED);
    say("menu at (%d, %d), flags 0x%x:\n", x, y, flags);
    for (int i = 0; i < menu->count; i++)
        say("  %d. %s\n", i + 1, menu->texts[i]);
    menu_owner = owner;
    open_menu = menu;
    return 1;
}
