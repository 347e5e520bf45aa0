namespace com.teldevel.cps.Runtime
{
    internal static class FieldChecks
    {
        /// <summary>
        /// Checks the table header, a 4-byte field of 4-byte alignment at slot 4, then the table
        /// end; &amp;&amp; stops at the first failure.
        /// </summary>
        public static bool IsValidInt32Field(RecordReader verifier, uint tablePosition)
        {
            return verifier.VerifyTableStart(tablePosition) && verifier.VerifyField(tablePosition, 4, 4ul, 4ul, false) && verifier.VerifyTableEnd(tablePosition);
        }
    }
}
