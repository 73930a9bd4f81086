namespace ServerApp.Reporting
{
    public class UnmappedUser : UserToGroup
    {
        public UnmappedUser(string username) : base(UnallocatedIndex, username, UnallocatedIndex)
        {
        }
    }
}
