namespace com.teldevel.cps.Runtime
{
    internal static class SmallFieldChecks
    {
        public static bool IsValidByteField(RecordReader verifier, uint tablePosition)
        {
            // Slot 4 is one byte with alignment 1, as used for a stored bool.
            return verifier.VerifyTableStart(tablePosition) && verifier.VerifyField(tablePosition, 4, 1ul, 1ul, false) && verifier.VerifyTableEnd(tablePosition);
        }
    }
}
