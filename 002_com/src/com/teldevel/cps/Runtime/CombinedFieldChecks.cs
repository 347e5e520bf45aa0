namespace com.teldevel.cps.Runtime
{
    internal static class CombinedFieldChecks
    {
        public static bool IsValidUint32AndUint16Field(RecordReader verifier, uint tablePosition)
        {
            // Slot 4 must hold 4 aligned bytes and slot 6 two aligned bytes, matching the uint32
            // and uint16 fields.
            return verifier.VerifyTableStart(tablePosition) && verifier.VerifyField(tablePosition, 4, 4ul, 4ul, false) && verifier.VerifyField(tablePosition, 6, 2ul, 2ul, false) && verifier.VerifyTableEnd(tablePosition);
        }
    }
}
