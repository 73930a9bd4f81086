/*
 * Writes all reservations as a header row plus one row per booking. Each row is the machine name
 * followed by the booking's CSV form, which is the layout ReservationReader expects.
 */
using System.Collections.Generic;
using System.Linq;

namespace GarneRo.Core.RoomBooking
{
    public class ReservationWriter
    {
        private readonly IFileWriter _fileWriter;

        public ReservationWriter(IFileWriter fileWriter)
        {
            _fileWriter = fileWriter;
        }

        public void Write(Dictionary<string, List<Reservation>> reservations)
        {
            var fileLines = new List<string>();
            // The header names the eleven columns in the order produced by the machine prefix
            // followed by ReservationAsCsvString.
            fileLines.Add("Machine,Start Time,End Time,Date,Timeout,Password,Type,Email,Booked By,GUID,Repeating");

            fileLines.AddRange(reservations.SelectMany(machine => machine.Value, (machine, reservation) => machine.Key + "," + reservation.ReservationAsCsvString));

            _fileWriter.WriteLines(fileLines);
        }
    }
}
