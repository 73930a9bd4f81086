namespace MsmProfiles
{
    public class ApplyProfileResult
    {
        public bool Success { get; set; }
        public string Description { get; set; }
    }
}
