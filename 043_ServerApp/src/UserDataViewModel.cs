using System.Collections.Generic;

namespace ServerApp
{
    public class UserDataViewModel
    {
        public string Username { get; set; }
        public int Role { get; set; }
        public bool IsEnabled { get; set; }
        public IEnumerable<long> Groups { get; set; }
    }
}
