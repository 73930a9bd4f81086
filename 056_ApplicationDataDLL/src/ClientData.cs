using System;
using System.Collections.Generic;
using Definitions;

namespace ApplicationDataDLL
{
    /// <summary>The favourites (desktop icons and programs to start) that are handed out to clients.</summary>
    public class FavouritesData
    {
        /// <summary>Fav1 and Fav2 are the global favourites, UFav1 and UFav2 a user's own.</summary>
        public enum Favourite_Type
        {
            Desktop_Icon = 0,
            Process_Start = 1,
            UFav1 = 2,
            UFav2 = 3,
            Fav1 = Desktop_Icon,
            Fav2 = Process_Start,
        }

        [Serializable]
        public class Favourite_Data
        {
            public Favourite_Type m_FavouriteType;
            public string m_FavouriteFriendlyName;
            public string m_FavouriteData;
            public string m_FavouriteExData;
            public Browser_Type m_BrowserSelection;
        }
    }

    public partial class clsTaltetraSettings
    {
        /// <summary>An issue a pupil reported through Confide, as it travels between console and server.</summary>
        [Serializable]
        public class clsSharpIssue
        {
            public int id;
            public string issue;
            public string contact;
            public int catagory;
            public int subCatagory;
            public DateTime UTCDateReported;
            public int severity;
            public int status;
            public bool Read;
            public string notes;
            /// <summary>Usernames the issue is assigned to, separated by commas.</summary>
            public string assignto;
        }
    }

    /// <summary>Which Windows Store apps the client is to stop (Blocks) or only report (Detect), by name.</summary>
    [Serializable]
    public class MetroBlockStatus
    {
        public List<string> Blocks { get; set; } = new List<string>();

        public List<string> Detect { get; set; } = new List<string>();
    }
}
