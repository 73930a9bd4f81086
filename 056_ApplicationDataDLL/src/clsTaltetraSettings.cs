namespace ApplicationDataDLL
{
    public partial class clsTaltetraSettings
    {
        /// <summary>
        /// A member of staff that a pupil can send a Confide report to: the account name, the name and
        /// description shown for it, and the path of its picture.
        /// </summary>
        public class clsSharpContact
        {
            public string username { get; set; }
            public string name { get; set; }
            public string desc { get; set; }
            public string imgLocation { get; set; }
        }
    }
}
