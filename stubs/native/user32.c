/* Stand-in for the Windows DLL user32.dll (built as libuser32.so for Mono on Linux); not the Windows DLL.
   RegisterWindowMessage: a case-insensitive hash of the name in 0xC000..0xFFFF, the same in every process. */
unsigned RegisterWindowMessageA(const char *s)
{
    unsigned h = 2166136261u;
    if (!s || !*s) return 0;
    for (; *s; s++) h = (h ^ (unsigned char)(*s >= 'a' && *s <= 'z' ? *s - 32 : *s)) * 16777619u;
    return 0xC000 + h % 0x4000;
}

unsigned RegisterWindowMessage(const char *s) __attribute__((alias("RegisterWindowMessageA")));
