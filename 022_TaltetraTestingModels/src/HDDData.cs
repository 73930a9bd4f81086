/*
 * Space figures for one drive, with the total computed rather than stored.
 */
namespace Taltetra.Testing.Models
{
    public class HDDData
    {
        public string DriveName { get; set; }
        public long UsedSpace { get; set; }
        public long RemainingSpace { get; set; }

        public long TotalSpace
        {
            get
            {
                // For example, 30 used plus 70 remaining gives 100, in whatever unit both fields
                // use.
                return UsedSpace + RemainingSpace;
            }
        }
    }
}
