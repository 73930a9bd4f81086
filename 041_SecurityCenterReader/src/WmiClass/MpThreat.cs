/*
 * Numbers ten threat fields from 0 through 9 in the fixed order listed.
 */
namespace SecurityCenterReader.WmiClass
{
    public enum MpThreat
    {
        SchemaVersion = 0,
        ThreatID = 1,
        ThreatName = 2,
        SeverityID = 3,
        CategoryID = 4,
        TypeID = 5,
        RollupStatus = 6,
        Resources = 7,
        DidThreatExecute = 8,
        IsActive = 9
    }
}
