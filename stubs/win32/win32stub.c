/*
 * Stand-in for the three Windows API calls that XamUpdate makes and that have no Linux library:
 * GetPrivateProfileString (KERNEL32.DLL) reads a key from an .ini file as Windows does;
 * GetSystemMenu and RemoveMenu (USER32.DLL) are a plain stand-in for the window manager, which
 * has no system menu here. XamUpdate.exe.config maps both DLL names to this library.
 */
#include <ctype.h>
#include <stdio.h>
#include <string.h>
#include <strings.h>

static char *trim(char *s)
{
    char *end;
    while (isspace((unsigned char)*s))
        s++;
    end = s + strlen(s);
    while (end > s && isspace((unsigned char)end[-1]))
        *--end = '\0';
    return s;
}

static int copy_out(const char *value, char *buffer, int size)
{
    int n = (int)strlen(value);
    if (size <= 0)
        return 0;
    if (n > size - 1)
        n = size - 1;
    memcpy(buffer, value, n);
    buffer[n] = '\0';
    return n;
}

/* The file name may hold backslashes, as the program joins its paths with "\". */
int GetPrivateProfileString(const char *section, const char *key, const char *def,
                            char *buffer, int size, const char *file_name)
{
    char path[4096], line[4096];
    int in_section = 0, n;
    FILE *file;

    snprintf(path, sizeof path, "%s", file_name);
    for (char *p = path; *p; p++)
        if (*p == '\\')
            *p = '/';
    file = fopen(path, "r");
    if (file == NULL)
        return copy_out(def ? def : "", buffer, size);
    while (fgets(line, sizeof line, file) != NULL) {
        char *text = trim(line), *eq;
        if (*text == '[') {
            char *close = strchr(text, ']');
            if (close != NULL) {
                *close = '\0';
                in_section = strcasecmp(trim(text + 1), section) == 0;
            }
            continue;
        }
        if (!in_section || *text == ';' || (eq = strchr(text, '=')) == NULL)
            continue;
        *eq = '\0';
        if (strcasecmp(trim(text), key) == 0) {
            n = copy_out(trim(eq + 1), buffer, size);
            fclose(file);
            return n;
        }
    }
    fclose(file);
    return copy_out(def ? def : "", buffer, size);
}

void *GetSystemMenu(void *window, int revert)
{
    return window;
}

int RemoveMenu(void *menu, int position, int flags)
{
    return 1;
}
