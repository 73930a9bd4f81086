// The namespace DataAccessLayer.Database is imported by IndividualVacuumResult; none of its callers use a
// member of it, so it is declared here without types.
namespace DataAccessLayer.Database
{
}
