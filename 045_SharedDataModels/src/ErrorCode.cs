/*
 * Error codes for two cases: not being in an organisation and having no authorised servers.
 */
namespace SharedDataModels
{
    public enum ErrorCode
    {
        NotInAnOrganisation,
        NotAuthorizedForAnyServers,
    }
}
