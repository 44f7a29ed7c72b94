/* Stand-in for the SIM calls of cellcore.dll, the Windows CE cellular core: this machine has no
 * phone radio, so every call answers SIM_E_RADIONOTPRESENT and gives no handle, no lock and an
 * unknown locked state. Built as libcellcore.so beside Brimeto.LandSurveyMobile.Common.dll,
 * whose .dll.config maps cellcore.dll to it (dllmap). */

#define SIM_E_RADIONOTPRESENT ((int)0x8800006A)

int SimInitialize(unsigned int flags, int callback, unsigned int param, int *sim)
{
    if (sim != 0)
        *sim = 0;
    return SIM_E_RADIONOTPRESENT;
}

int SimDeinitialize(int sim)
{
    return SIM_E_RADIONOTPRESENT;
}

int SimGetLockingStatus(int sim, unsigned int facility, const char *password, int *enabled)
{
    if (enabled != 0)
        *enabled = 0;
    return SIM_E_RADIONOTPRESENT;
}

int SimGetPhoneLockedState(int sim, unsigned int *lockedState)
{
    if (lockedState != 0)
        *lockedState = 0; /* SIM_LOCKEDSTATE_UNKNOWN */
    return SIM_E_RADIONOTPRESENT;
}

int SimUnlockPhone(int sim, const char *password, const char *newPin)
{
    return SIM_E_RADIONOTPRESENT;
}
