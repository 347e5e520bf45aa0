namespace com.teldevel.cps.Runtime
{
    internal static class SmallFieldChecks
    {
        public static bool IsValidByteField(RecordReader verifier, uint tablePosition)
        {
            // Slot 4 is one byte with alignment 1, as used for a stored bool.
            return verifier.ROenf4yK9oYhRR8A3Lin1U(tablePosition) && verifier.KGOSAgaMFR_OSuG2P(tablePosition, 4, 1ul, 1ul, false) && verifier.zjgoXhyCOkzjFo5cMIta(tablePosition);
        }
    }
}
