/*
 * Stand-in for the native protection service that NativeLibraryLoader.LoadProtectionLibrary loads
 * (built beside the program under the file name that loader asks for on Linux). It stands for a
 * licence check and refuses every request: it writes no reply and returns -1. No key, setting or
 * switch changes that.
 */
int cps_dispatch(const char *command, const unsigned char *request, int request_size,
                 unsigned char *reply, int reply_capacity)
{
    (void)command;
    (void)request;
    (void)request_size;
    (void)reply;
    (void)reply_capacity;
    return -1;
}
