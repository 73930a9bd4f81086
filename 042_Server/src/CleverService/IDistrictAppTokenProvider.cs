/*
 * Contract for looking up the app token for a given district id.
 */
namespace Server.CleverService
{
    public interface IDistrictAppTokenProvider
    {
        string GetDistrictAppToken(string districtId);
    }
}
