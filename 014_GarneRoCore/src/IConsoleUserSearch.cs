namespace GarneRo.Core
{
    public interface IConsoleUserSearch
    {
        string FindConsoleUsername(string fullyQualifiedUser);


        // Consider this an interface within in interface. We don't want to return a common type in this library, i.e. something that could come from Windows.Identity.UserReference, so
        // clients should use an extension method to cast this object back etc.

        object FindAccessRights(string fullyQualifiedUser);
    }
}
