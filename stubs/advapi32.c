/*
 * Stand-in for the Windows advapi32.dll calls that Module1.ProcessTerminate makes, built as
 * libadvapi32.so, which Mono loads for "advapi32.dll". There are no privileges to adjust here:
 * each call changes nothing and reports success.
 */
typedef struct { int LowPart, HighPart; } LUID;

int OpenProcessToken(int ProcessHandle, int DesiredAccess, int *TokenHandle)
{
    (void)ProcessHandle;
    (void)DesiredAccess;
    (void)TokenHandle;
    return 1;
}

int LookupPrivilegeValue(const char *lpSystemName, const char *lpName, LUID *lpLuid)
{
    (void)lpSystemName;
    (void)lpName;
    (void)lpLuid;
    return 1;
}

int AdjustTokenPrivileges(int TokenHandle, int DisableAllPrivileges, void *NewState,
                          int BufferLength, void *PreviousState, int *ReturnLength)
{
    (void)TokenHandle;
    (void)DisableAllPrivileges;
    (void)NewState;
    (void)BufferLength;
    (void)PreviousState;
    (void)ReturnLength;
    return 1;
}
