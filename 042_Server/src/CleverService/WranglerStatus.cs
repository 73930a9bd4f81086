/*
 * Captures an import's problems for CleverStatusFormatter. Duplicate users, and the Ids of unknown
 * students followed by unknown teachers, are copied into lists at construction. Conflicting group
 * names are stored as given and enumerated on each use.
 */
using System.Collections.Generic;
using System.Linq;
using Clever;

namespace Server.CleverService
{
    public class WranglerStatus
    {
        public WranglerStatus(CleverDataModel dataModel, IEnumerable<string> conflictingGroupNames)
        {
            ConflictingGroups = conflictingGroupNames;
            _duplicateUsers = dataModel.DuplicateUsers.ToList();
            var studentsIds = dataModel.UnknownStudents.Select(s => s.Id);
            var teacherIds = dataModel.UnknownTeachers.Select(s => s.Id);
            _unknownUsers = studentsIds.Concat(teacherIds).ToList();
        }
        
        private readonly List<DuplicateUser> _duplicateUsers;

        public IEnumerable<DuplicateUser> DuplicateUsers => _duplicateUsers;
        
        private readonly List<string> _unknownUsers;

        public IEnumerable<string> UnknownUsers => _unknownUsers;

        public IEnumerable<string> ConflictingGroups { get; }
    }
}
