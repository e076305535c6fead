/* Stand-in for User32.dll's FlashWindowEx, built as libUser32.so beside AutoSender.exe. There is
 * no taskbar here, so it flashes nothing and returns 0. */
int FlashWindowEx(void *pfwi)
{
    (void)pfwi;
    return 0;
}
