/* Stand-in for the two user32.dll calls Form1 makes (RegisterHotKey, UnregisterHotKey): Mono has
   no user32, and this host has no global hot keys, so both answer FALSE. app.config maps
   user32.dll here. */
int RegisterHotKey(void *hWnd, int id, unsigned int fsModifiers, unsigned int vk) { return 0; }
int UnregisterHotKey(void *hWnd, int id) { return 0; }
