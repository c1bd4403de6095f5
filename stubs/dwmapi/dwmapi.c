/* Stands in for Windows' dwmapi.dll (the desktop window manager) under Mono:
   DwmSetWindowAttribute (dark title bar colours) does nothing and reports success.
   Build: gcc -shared -fPIC -o libdwmapi.so dwmapi.c */
int DwmSetWindowAttribute(void *hwnd, int attr, void *value, int size) { return 0; }
