namespace Taltetra.Enrollment.Models
{
    /// <summary>
    /// The enrollment of a device in an organisation, as the Enrollment Service returns it.
    /// </summary>
    public class DeviceEnrollmentModel
    {
        public string DeviceId { get; set; }

        public string OrgKey { get; set; }
    }
}
