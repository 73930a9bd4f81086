/*
 * Models one booking of a machine for a time span on a date, and renders it in several
 * comma-separated and HTML text forms. ReservationAsString is the only property not marked
 * XmlIgnore, so XML serialization carries eleven fields through it, and its setter reads them back
 * by position. ReservationAsCsvString and ReservationAsWebServerString produce output only;
 * ReservationReader parses the CSV form back. CompareTo orders bookings by date and then start
 * time, while Equals tests whether two bookings on the same date overlap.
 */
using System;
using System.Xml.Serialization;

namespace GarneRo.Core.RoomBooking
{
  public class Reservation : IComparable<Reservation>
  {
    [XmlIgnore] public string Password { get; private set; } = "";
    /// <summary>
    /// Holds the timeout in milliseconds; it stays -1 until the full constructor or the string
    /// setter assigns it.
    /// </summary>
    [XmlIgnore] public int TimeOutLength { get; private set; } = -1;
    [XmlIgnore] public string OverridePassword { get; private set; } = "";
    [XmlIgnore] public string Guid { get; set; } = "";
    [XmlIgnore] public string MachineName { get; set; } = "";

    /// <summary>
    /// The parameterless constructor lets the XML serializer create an instance before it assigns
    /// ReservationAsString.
    /// </summary>
    public Reservation()
    {
    }

    public Reservation(TimeSpan startTime, TimeSpan endTime, DateTime reservationDate, int timeoutLength, string password,
      AllowedBookingTypes reservedType, string email, string bookedBy, string overridePassword, int warningTime, string machine)
    {
      StartTime = startTime;
      EndTime = endTime;
      ReservedDate = reservationDate;
      TimeOutLength = timeoutLength;
      Password = password;
      BookingType = reservedType;
      Email = email;
      Username = bookedBy;
      OverridePassword = overridePassword;
      WarningTime = warningTime;
      MachineName = machine;
    }

    [XmlIgnore] public DateTime ReservedDate { get; private set; }
    [XmlIgnore] public TimeSpan StartTime { get; private set; }
    [XmlIgnore] public TimeSpan EndTime { get; private set; }
    [XmlIgnore] public AllowedBookingTypes BookingType { get; private set; }
    [XmlIgnore] public string Email { get; private set; }
    [XmlIgnore] public string Username { get; private set; }

    [XmlIgnore] public int WarningTime { get; private set; }
    [XmlIgnore] public bool IsRepeating { get; set; }


    /// <summary>
    /// Times are written as whole milliseconds since midnight, so 09:30 becomes 34200000.
    /// MachineName and IsRepeating are not included.
    /// </summary>
    public string ReservationAsString
    {
      get
      {
        return
          Math.Round(StartTime.TotalMilliseconds, 0) + "," +       
          Math.Round(EndTime.TotalMilliseconds, 0) + "," +
          ReservedDate.ToString("yyyy/MM/dd") + "," +
          TimeOutLength + "," + 
          Password + "," + 
          ((int) BookingType).ToString()  + "," +     
          Email + "," + 
          Username + "," + 
          OverridePassword + "," + 
          WarningTime + "," +
          Guid;
      }
      set
      {
        // Fields are read by position, so none of the text fields may contain a comma. Fewer than
        // eleven parts makes the setter throw IndexOutOfRangeException.
        var strings = value.Split(',');
        StartTime = TimeSpan.FromMilliseconds(Convert.ToDouble(strings[0]));
        EndTime = TimeSpan.FromMilliseconds(Convert.ToDouble(strings[1]));
        ReservedDate = Convert.ToDateTime(strings[2]);
        TimeOutLength = Convert.ToInt32(strings[3]);
        Password = strings[4];
        // The booking type is stored as its number, which Enum.Parse accepts as readily as a name.
        BookingType = (AllowedBookingTypes)Enum.Parse(typeof(AllowedBookingTypes), strings[5]);
        Email = strings[6];
        Username = strings[7];
        OverridePassword = strings[8];
        WarningTime = Convert.ToInt32(strings[9]);
        Guid = strings[10];
      }
    }

    [XmlIgnore]
    public string ReservationAsEmailString
    {
      get
      {
        // The timeout time is the start time plus TimeOutLength milliseconds; for example, a start
        // of 09:00 with 900000 gives 09:15.
        var timeout = StartTime.Add(new TimeSpan(0, 0, 0, 0, TimeOutLength));
        return "Reservation Start - " + StartTime.Hours.ToString("00") + ":" + StartTime.Minutes.ToString("00") + "<br>" +
               "Reservation End - " + EndTime.Hours.ToString("00") + ":" + EndTime.Minutes.ToString("00") + "<br>" +
               "Reservation Date - " + ReservedDate.ToString("yyyy/MM/dd") + "<br>" +
               "Reservation will timeout at - " + timeout.Hours.ToString("00") + ":" + timeout.Minutes.ToString("00") + "<br>" +
               "Reservation Type - " + GetFriendlyReservationName(BookingType) + "<br>" +
               "User that made the reservation - " + Username + "<br>" +
               "To unlock this booking use the reservation password<br>" +
               "Reserved Machine - " + MachineName ;
      }
    }

    /// <summary>
    /// Booking types not listed in the switch give an empty string.
    /// </summary>
    private static string GetFriendlyReservationName(AllowedBookingTypes bookingType)
    {
      switch (bookingType)
      {
        case AllowedBookingTypes.Drop_In:
          return "Drop-in Booking";
        case AllowedBookingTypes.Room:
          return "Room Booking";
        case AllowedBookingTypes.Single_PC:
          return "Single Pc Booking";
        case AllowedBookingTypes.Drop_In_Room:
          return "Room Drop-in Booking";
        case AllowedBookingTypes.Unavailable:
          return "Unavailable Booking";
      }

      return string.Empty;
    }

    /// <summary>
    /// Username and Email appear only when no username is given or the given one matches the
    /// booker. Otherwise a blank placeholder keeps the number of comma-separated fields the same.
    /// </summary>
    public string ReservationAsWebServerString(string username)
    {
      var reservation = StartTime.Hours.ToString("00") + ":" + StartTime.Minutes.ToString("00") + "," +
                        EndTime.Hours.ToString("00") + ":" + EndTime.Minutes.ToString("00") + "," + ((int)BookingType).ToString() + ",";
        if (string.IsNullOrEmpty(username) || Username == username)
        {
            reservation += Username + "," + Email;
        }
        else
        {
            reservation += " , ";
        }
        
        // A date equal to DateTime.MinValue is written with the long time pattern instead of the
        // short date pattern; both use the current culture.
        reservation += "," + Guid + "," + IsRepeating.ToString() + "," + (ReservedDate == DateTime.MinValue ? ReservedDate.ToString("T") : ReservedDate.ToString("d"));

      return reservation;
    }

    /// <summary>
    /// The row carries ten fields: start and end as HH:mm, the date, the timeout in minutes,
    /// password, type number, email, user, Guid and IsRepeating.
    /// </summary>
    [XmlIgnore]
    public string ReservationAsCsvString
    {
      get
      {
        // The date is wrapped as ="yyyy/MM/dd" so a spreadsheet keeps it as text, and
        // ReservationReader strips the equals sign and quotes. Dividing by 60000.0 turns
        // milliseconds back into minutes, so 900000 is written as 15.
        return StartTime.Hours.ToString("00") + ":" + StartTime.Minutes.ToString("00") + "," +
               EndTime.Hours.ToString("00") + ":" + EndTime.Minutes.ToString("00") + "," +
               "\"=\"\"" + ReservedDate.ToString("yyyy/MM/dd") + "\"\"\"" + "," +
               TimeOutLength/60000.0 + "," +
               Password + "," +
               ((int) BookingType).ToString() + "," +
                Email + "," + 
                Username + "," + 
                Guid + "," +
                IsRepeating.ToString();


      }
    }

    /// <summary>
    /// Orders by date and then start time. EndTime is ignored, so two bookings with the same date
    /// and start time compare as equal.
    /// </summary>
    public int CompareTo(Reservation other)
    {
      if (ReservedDate == other.ReservedDate)
      {
        if (StartTime == other.StartTime)
        {
          return 0;
        }
        else if (StartTime < other.StartTime)
        {
          return -1;
        }
        else
        {
          return 1;
        }
      }
      else if (ReservedDate < other.ReservedDate)
      {
        return -1;
      }
      else
      {
        return 1;
      }
    }

    /// <summary>
    /// Returns true when both bookings fall on the same date and their time ranges overlap or start
    /// together. For example, 09:00-10:00 against 09:30-11:00 is true, while back-to-back
    /// 09:00-10:00 and 10:00-11:00 is false because every bound check is strict. This method
    /// overloads object.Equals rather than overriding it.
    /// </summary>
    public bool Equals(Reservation res2)
    {
      if (res2.ReservedDate != ReservedDate)
      {
        return false;
      }
      if (res2.StartTime > StartTime && res2.StartTime < EndTime)
      {
        return true;
      }
      if (res2.StartTime == StartTime)
      {
        return true;
      }
      else if (StartTime > res2.StartTime && StartTime < res2.EndTime)
      {
        return true;
      }
      if (res2.EndTime > StartTime && res2.EndTime < EndTime)
      {
        return true;
      }
      else if (EndTime > res2.StartTime && EndTime < res2.EndTime)
      {
        return true;
      }
      return false;
    }
  }
}
