namespace Definitions
{
    public enum GroupType
    {
        EntireNetwork,
        BuiltInUserGroup,
        BuiltInComputerGroup,
        UserGroup,
        ComputerGroup,
        GroupUnknown,
        ClassRoom,
        SystemLogin,
        SystemUnknown,
        SystemStudent,
        AllUsers,
        AllComputers,
        AllDevices,
        Default,
        Builtin = BuiltInUserGroup,
        BuiltinAccessedFromComputer = BuiltInComputerGroup,
        Computer = BuiltInComputerGroup,
    }

    public enum GroupOrigin
    {
        UnSet = 0,
        Taltetra = 36,
        SIS = 24,
        Google = 25,
        VNCListServer = 1,
    }
}
