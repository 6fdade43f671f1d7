/* Stand-in for kernel32.dll: the user's UI language and the thread's execution state. */
static unsigned int state;

unsigned short GetUserDefaultUILanguage(void)
{
    return 1033;
}

unsigned int SetThreadExecutionState(unsigned int flags)
{
    unsigned int previous = state;
    state = flags;
    return previous;
}
