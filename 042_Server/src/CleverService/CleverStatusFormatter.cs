/*
 * Turns a WranglerStatus into a single status string. It is "OK" when there are no unknown users,
 * duplicate users or conflicting groups. Otherwise it is a message starting "WARNING: " that
 * describes each problem found.
 */
using System.Linq;

namespace Server.CleverService
{
    public class CleverStatusFormatter
    {
        private const string Header = "WARNING: ";

        public static string Format(WranglerStatus wranglerStatus)
        {
            var unknown = wranglerStatus.UnknownUsers.ToList();
            var duplicate = wranglerStatus.DuplicateUsers.ToList();
            var conflicting = wranglerStatus.ConflictingGroups.ToList();

            const string statusOk = "OK";
            var indicator = statusOk;
            if (unknown.Any() || duplicate.Any() || conflicting.Any())
            {
                indicator = Header;
                if (conflicting.Any())
                {
                    // The conflict list ends in a newline, so the next message starts on its own
                    // line.
                    indicator += "Sections conflict with existing groups. Following Sections not imported. Remove the existing groups to import:\n" + 
                                 string.Join(", ", conflicting.Select(g => $"'{g}'")) + "\n";
                }

                if (unknown.Any())
                {
                    indicator += $"{unknown.Count} user(s) were not imported due to having no username and no email";
                }

                if (duplicate.Any())
                {
                    var duplicateMessage = string.Join(",",
                                               duplicate.Select(u => $"(id = {u.Id}, username = {u.UserName})")) +
                                           " duplicate teacher(s) were not given console access rights";

                    // " and " is added whenever text already follows the header, including after
                    // the conflict list. Example: 2 unknown users and 1 duplicate give "WARNING: 2
                    // user(s) ... email and (id = ..., username = ...) duplicate teacher(s) ...".
                    indicator += indicator == Header
                        ? duplicateMessage
                        : " and " + duplicateMessage;
                }
            }

            return indicator;
        }
    }
}
