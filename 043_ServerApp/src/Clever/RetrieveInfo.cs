using System.Collections.Generic;
using Clever;

namespace ServerApp.Clever
{
    public class RetrieveInfo
    {
        public string ErrorMessage { get; set; }
        public District District { get; set; }
        public IEnumerable<School> Schools { get; set; }
    }
}
