using System;
using System.Collections.Generic;
using System.Reflection;
using Definitions;
using log4net;
using Newtonsoft.Json.Linq;

namespace ServerApp.Reporting
{
    public class UserData
    {
        public string Username { get; set; }
        public int Role { get; set; }
        public bool IsEnabled { get; set; }

        public UserData(string username, int role, bool isEnabled)
        {
            Username = username;
            Role = role;
            IsEnabled = isEnabled;
        }

        public static UserData FromCsv(string user)
        {
            try
            {
                var splitUser = user.Split(',');
                var role = int.Parse(splitUser[1]);
                if (Enum.IsDefined(typeof(Role), role))
                {
                    var isEnabled = splitUser[2].Trim().ToLower() == "true";
                    return new UserData(splitUser[0].Trim(), role, isEnabled);
                }

                Log.WarnFormat("Importing insight user '{0}' failed, role '{1}' does not exist", user, role);
                return null;
            }
            catch (Exception)
            {
                Log.WarnFormat("Importing insight user '{0}' failed.", user);
                return null;
            }
        }

        public static UserData FromJson(JToken user)
        {
            return new UserData((string)user["Username"], (int)user["Role"], (bool)user["IsEnabled"]);
        }

        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
    }

    public sealed class UserDataEqualityComparer : IEqualityComparer<UserData>
    {
        public bool Equals(UserData x, UserData y)
        {
            if (ReferenceEquals(x, y)) return true;
            if (ReferenceEquals(x, null)) return false;
            if (ReferenceEquals(y, null)) return false;
            if (x.GetType() != y.GetType()) return false;
            return string.Equals(x.Username, y.Username) && x.Role == y.Role && x.IsEnabled == y.IsEnabled;
        }

        public int GetHashCode(UserData obj)
        {
            unchecked
            {
                var hashCode = obj.Username?.GetHashCode() ?? 0;
                hashCode = (hashCode * 397) ^ obj.Role;
                hashCode = (hashCode * 397) ^ obj.IsEnabled.GetHashCode();
                return hashCode;
            }
        }
    }
}
