/*
 * Loads reservations from a comma-separated file into a dictionary keyed by machine name, each
 * value listing that machine's bookings in file order. The file stores neither the override
 * password nor the warning interval, so every booking gets the values the caller passes in. Column
 * positions match the rows ReservationWriter produces.
 */
using System;
using System.Collections.Generic;

namespace GarneRo.Core.RoomBooking
{
    public class ReservationReader
    {
        private readonly IFileReader _fileReader;

        public ReservationReader(IFileReader fileReader)
        {
            _fileReader = fileReader;
        }

        public Dictionary<string, List<Reservation>> Read(string overridePassword, int intervalWarning)
        {
            var strings = _fileReader.ReadAllLines();
            return CreateBookingsFromFile(strings, overridePassword, intervalWarning);
        }

        private static Dictionary<string, List<Reservation>> CreateBookingsFromFile(IEnumerable<string> fileData, string overridePassword, int intervalWarning)
        {
            var result = new Dictionary<string, List<Reservation>>();
            foreach (var fileLine in fileData)
            {
                var dataString = fileLine.Split(',');  
                // Skips rows with fewer than eleven fields, the header row whose first column is
                // "Machine", and rows with no machine name.
                if (dataString.Length < 11 || dataString[0] == "Machine" || string.IsNullOrEmpty(dataString[0]))
                {
                    continue;
                }
                if (!result.ContainsKey(dataString[0]))
                {
                    var reservations = new List<Reservation>();
                    reservations.Add(BuildReservationFromDataString(dataString, overridePassword, intervalWarning));
                    result.Add(dataString[0], reservations);
                }
                else
                {
                    result[dataString[0]].Add(BuildReservationFromDataString(dataString, overridePassword, intervalWarning));
                }
            }

            return result;
        }

        private static Reservation BuildReservationFromDataString(string[] dataString, string overridePassword, int intervalWarning)
        {
            var startTime = dataString[1].Split(':');
            var endTime = dataString[2].Split(':');

            // Times are read as HH:mm, with seconds set to zero.
            var openingTime = new TimeSpan(Convert.ToInt32(startTime[0]), Convert.ToInt32(startTime[1]),
                0);

            var closingTime = new TimeSpan(Convert.ToInt32(endTime[0]), Convert.ToInt32(endTime[1]), 0);
            // The type column holds the numeric value of the enum.
            var reservationType = (AllowedBookingTypes) Convert.ToInt32(dataString[6]);

            // The date column arrives as ="yyyy/MM/dd", so the equals sign and quotes are removed
            // before parsing. The timeout is converted from minutes to milliseconds, so 15 becomes
            // 900000.
            return new Reservation
            (
                openingTime,
                closingTime,
                Convert.ToDateTime(dataString[3].Replace("=", "").Replace("\"","")),
                Convert.ToInt32(dataString[4])*60000,
                dataString[5],
                reservationType,
                dataString[7],
                dataString[8],
                overridePassword,
                intervalWarning,
                dataString[0]
            )
            { 
                // Guid and IsRepeating are not constructor parameters, so they are set afterwards.
                // The repeating column must read "true" or "false" in any letter case.
                Guid = dataString[9],
                IsRepeating = Convert.ToBoolean(dataString[10])
            };
        }
    }
}
