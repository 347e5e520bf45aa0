namespace com.teldevel.cps.Runtime
{
    internal static class ExtendedFieldChecks
    {
        public static bool IsValidNestedField(RecordReader verifier, uint tablePosition)
        {
            // Slot 6 is checked as a string field; false marks it optional, so a missing name
            // still passes.
            return verifier.VerifyTableStart(tablePosition) && verifier.VerifyField(tablePosition, 4, 4ul, 4ul, false) && verifier.O9Hmm2Y4bxD1ig3EEt(tablePosition, 6, false) && verifier.VerifyTableEnd(tablePosition);
        }
    }
}
