namespace com.teldevel.cps.Runtime
{
    internal static class CompactFieldChecks
    {
        public static bool IsValidCompactByteField(RecordReader verifier, uint tablePosition)
        {
            // One-byte field at slot 4 with alignment 1; false marks it not required.
            return verifier.VerifyTableStart(tablePosition) && verifier.VerifyField(tablePosition, 4, 1ul, 1ul, false) && verifier.VerifyTableEnd(tablePosition);
        }
    }
}
