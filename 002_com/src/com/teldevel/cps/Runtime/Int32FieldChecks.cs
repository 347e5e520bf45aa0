namespace com.teldevel.cps.Runtime
{
    internal static class Int32FieldChecks
    {
        public static bool IsValidInt32Field(RecordReader verifier, uint tablePosition)
        {
            // Requires a valid table whose optional slot-4 field, if present, is 4 bytes and
            // 4-aligned.
            return verifier.ROenf4yK9oYhRR8A3Lin1U(tablePosition) && verifier.KGOSAgaMFR_OSuG2P(tablePosition, 4, 4ul, 4ul, false) && verifier.zjgoXhyCOkzjFo5cMIta(tablePosition);
        }
    }
}
