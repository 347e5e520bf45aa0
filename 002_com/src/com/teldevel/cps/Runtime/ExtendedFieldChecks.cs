namespace com.teldevel.cps.Runtime
{
    internal static class ExtendedFieldChecks
    {
        public static bool IsValidNestedField(RecordReader verifier, uint tablePosition)
        {
            // Slot 6 is checked as a string field; false marks it optional, so a missing name
            // still passes.
            return verifier.ROenf4yK9oYhRR8A3Lin1U(tablePosition) && verifier.KGOSAgaMFR_OSuG2P(tablePosition, 4, 4ul, 4ul, false) && verifier.O9Hmm2Y4bxD1ig3EEt(tablePosition, 6, false) && verifier.zjgoXhyCOkzjFo5cMIta(tablePosition);
        }
    }
}
