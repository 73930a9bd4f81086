/*
 * Declares a lookup returning RetrieveInfo for a district ID.
 */
namespace ServerApp.Clever
{
    public interface ICleverIntegration
    {
        RetrieveInfo GetCleverIds(string districtId);
    }
}
