namespace com.teldevel.cps.Runtime
{
    internal static class SimpleFieldChecks
    {
        public static bool IsValidUint32Field(RecordReader verifier, uint tablePosition)
        {
            // Same 4-byte check as the int32 helpers; signedness does not matter to the verifier.
            return verifier.VerifyTableStart(tablePosition) && verifier.VerifyField(tablePosition, 4, 4ul, 4ul, false) && verifier.VerifyTableEnd(tablePosition);
        }
    }
}
