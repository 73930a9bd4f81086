namespace Definitions
{
    public enum AccessType
    {
        FullControl,
        Granted,
        assigned,
        GroupAccessFull,
    }

    public enum EntityType
    {
        User,
    }

    public enum Role
    {
        User,
        Administrator,
    }

    public enum ReadOrWrite
    {
        Read,
        Write,
    }
}
