namespace com.teldevel.cps.Runtime
{
    internal static class Int32FieldChecks
    {
        public static bool IsValidInt32Field(RecordReader verifier, uint tablePosition)
        {
            // Requires a valid table whose optional slot-4 field, if present, is 4 bytes and
            // 4-aligned.
            return verifier.VerifyTableStart(tablePosition) && verifier.VerifyField(tablePosition, 4, 4ul, 4ul, false) && verifier.VerifyTableEnd(tablePosition);
        }
    }
}
