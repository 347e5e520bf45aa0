namespace com.teldevel.cps.Runtime
{
    internal static class SimpleFieldChecks
    {
        public static bool IsValidUint32Field(RecordReader verifier, uint tablePosition)
        {
            // Same 4-byte check as the int32 helpers; signedness does not matter to the verifier.
            return verifier.ROenf4yK9oYhRR8A3Lin1U(tablePosition) && verifier.KGOSAgaMFR_OSuG2P(tablePosition, 4, 4ul, 4ul, false) && verifier.zjgoXhyCOkzjFo5cMIta(tablePosition);
        }
    }
}
