/* Stand-in for Windows' user32.dll, for the project's DllImports under Mono:
 * FindWindow looks for a top-level X window by its WM_CLASS (class or instance name) or its
 * title, and DrawText with DT_CALCRECT wraps text to the rectangle's width with fixed character
 * metrics and sets the rectangle's bottom. */
#include <stdint.h>
#include <string.h>
#include <X11/Xlib.h>
#include <X11/Xutil.h>

#define DT_SINGLELINE 0x20
#define DT_CALCRECT 0x400
#define CHAR_WIDTH 7
#define LINE_HEIGHT 13

typedef struct { int32_t left, top, right, bottom; } RECT;

static int ignore_errors(Display *display, XErrorEvent *error) { return 0; }

intptr_t FindWindow(const char *class_name, const char *title)
{
    Display *display = XOpenDisplay(NULL);
    if (!display) return 0;
    XSetErrorHandler(ignore_errors);
    Window root, parent, *children = NULL, found = 0;
    unsigned int count = 0;
    if (XQueryTree(display, DefaultRootWindow(display), &root, &parent, &children, &count)) {
        for (unsigned int i = 0; i < count && !found; i++) {
            XClassHint hint = { NULL, NULL };
            char *name = NULL;
            if (class_name && XGetClassHint(display, children[i], &hint)) {
                if ((hint.res_class && !strcmp(hint.res_class, class_name)) ||
                    (hint.res_name && !strcmp(hint.res_name, class_name)))
                    found = children[i];
                if (hint.res_class) XFree(hint.res_class);
                if (hint.res_name) XFree(hint.res_name);
            }
            if (!found && title && XFetchName(display, children[i], &name) && name) {
                if (!strcmp(name, title)) found = children[i];
                XFree(name);
            }
        }
        if (children) XFree(children);
    }
    XCloseDisplay(display);
    return (intptr_t)found;
}

/* Characters of UTF-8 text, a multi-byte character counting as one. */
static int width_of(const char *text, int bytes)
{
    int chars = 0;
    for (int i = 0; i < bytes; i++)
        if ((text[i] & 0xC0) != 0x80) chars++;
    return chars * CHAR_WIDTH;
}

int DrawText(intptr_t hdc, const char *text, int count, RECT *rect, unsigned int format)
{
    int length = count < 0 ? (int)strlen(text) : count;
    int width = rect->right - rect->left, lines = 1, line_width = 0;
    if (!(format & DT_SINGLELINE)) {
        for (int i = 0; i < length;) {
            if (text[i] == '\n') { lines++; line_width = 0; i++; continue; }
            int end = i;
            while (end < length && text[end] != ' ' && text[end] != '\n') end++;
            int word = width_of(text + i, end - i), space = line_width ? CHAR_WIDTH : 0;
            if (line_width && line_width + space + word > width) { lines++; line_width = word; }
            else line_width += space + word;
            i = end;
            while (i < length && text[i] == ' ') i++;
        }
    }
    int height = lines * LINE_HEIGHT;
    if (format & DT_CALCRECT) rect->bottom = rect->top + height;
    return height;
}
