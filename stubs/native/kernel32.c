/* Stand-in for the two kernel32.dll entry points that Date2_NET calls (SetThreadLocale,
   GetThreadLocale), which Mono does not provide: it holds the thread locale as Windows does. */
static __thread int thread_locale = 0x0400; /* LOCALE_USER_DEFAULT until one is set */

int SetThreadLocale(int locale)
{
    thread_locale = locale;
    return 1;
}

int GetThreadLocale(void)
{
    return thread_locale;
}
