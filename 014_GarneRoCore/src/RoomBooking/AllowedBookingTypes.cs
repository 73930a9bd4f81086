namespace GarneRo.Core.RoomBooking
{
    /// <summary>
    /// The ordinal values of these enum types are important to the booking system.
    /// </summary>
    public enum AllowedBookingTypes
    {
        Single_PC, Room, Drop_In, Drop_In_Room, Unavailable
    }
}
