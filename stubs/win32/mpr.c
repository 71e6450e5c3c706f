/* Stand-in for mpr.dll on Linux (libmpr.so), not the Windows library: no folder here is a mapped
 * network drive, so WNetGetConnection always answers ERROR_NOT_CONNECTED. */
int WNetGetConnection(const char *local, char *remote, int *length)
{
    (void)local; (void)remote; (void)length;
    return 2250;
}
