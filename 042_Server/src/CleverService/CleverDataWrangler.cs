/*
 * Turns Clever roster data from one or more buses into classroom groups, member changes and
 * console access rights, merged with the groups and rights that already exist. The constructor
 * flattens the buses, drops sections whose names clash with existing non-Clever groups and builds
 * a CleverDataModel that every later call reads. Groups, AddedGroupMembers and RemovedGroupMembers
 * compare imported classes with existing groups. GetCombinedAccessRights merges teacher and admin
 * rights, replacing only entries tied to groups for which IsCleverGroup is true and keeping the
 * rest.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ApplicationDataDLL;
using Definitions;
using Clever;
using GarneRo.Core.Extensions;
using log4net;
using static ApplicationDataDLL.clsGroup;

namespace Server.CleverService
{
    public class CleverDataWrangler
    {
        /// <summary>
        /// Stored as MemberWhyAdded on every member this class creates. Added and removed member
        /// detection only looks at members carrying this exact text, so changing it would hide
        /// members from earlier imports.
        /// </summary>
        public static readonly string ImportedByClever = "Clever import";
        private static readonly ILog Log = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);
        /// <summary>
        /// Supplies the BasicConsole template. It is written into each teacher's rights and also
        /// compared against to decide whether an existing entry must be rewritten.
        /// </summary>
        private readonly Func<clsAccessRight2> _defaultConsoleAccessRightsProvider;
        /// <summary>
        /// Called once per group entry in BuildGroupAccess, so each teacher group access gets its
        /// own extended rights object.
        /// </summary>
        private readonly Func<clsGroupsAccess.clsExtendedGroupAccessRights> _createExtendedAccessRights;
        /// <summary>
        /// Assigned once, in BuildModel during construction, and read by every public method
        /// afterwards.
        /// </summary>
        private CleverDataModel _dataModel;
        /// <summary>
        /// Existing groups, copied to a list at construction. The conflict filter, the Clever and
        /// non-Clever access split and the GUID matching for member changes all read this list.
        /// </summary>
        private readonly IReadOnlyCollection<clsGroup> _currentGroups;
        /// <summary>
        /// Names of sections dropped for clashing with non-Clever groups. It is replaced during
        /// construction and passed out through ReadStatus.
        /// </summary>
        private IEnumerable<string> _conflictingGroupNames = new string[0];

        public CleverDataWrangler(
            IEnumerable<SchoolBus> buses,
            IEnumerable<clsGroup> existingGroups,
            Func<clsGroupsAccess.clsExtendedGroupAccessRights> defaultTeacherExtendedAccessRightsProvider = null, 
            Func<clsAccessRight2> createAccessRights = null,
            CleverDataOptions options = null)
        {
            // This must run before BuildModel, because the section conflict filter reads
            // _currentGroups while the model is being built.
            _currentGroups = existingGroups.ToList();
            // Teachers get extended rights from the injected provider when one is given. Admin
            // entries always use the fixed full set in BuildAdminGroupAccess.
            _createExtendedAccessRights = defaultTeacherExtendedAccessRightsProvider ?? DefaultExtenedGroupAccessRights;
            _defaultConsoleAccessRightsProvider = createAccessRights ?? DefaultConsoleAccessRights;
            BuildModel(buses.ToList(), options ?? new CleverDataOptions());
        }

        private void BuildModel(IReadOnlyCollection<SchoolBus> buses, CleverDataOptions options)
        {
            // Sections, students and teachers from all buses are pooled into one model, so a class
            // or person from any bus is visible to every query.
            var sectionsCollection = buses.SelectMany(b => b.Sections);
            var studentsCollection = buses.SelectMany(b => b.Students);
            var teachersCollection = buses.SelectMany(b => b.Teachers);
            // Only sections that survive the name conflict filter become classes. Students and
            // teachers are passed through unfiltered.
            var sections = FilterConflictingSections(sectionsCollection);
            _dataModel = new CleverDataModel(sections, studentsCollection, teachersCollection, options);
        }

        public static clsAccessRight2 DefaultConsoleAccessRights()
        {
            return new clsAccessRight2();
        }

        public IEnumerable<clsGroup> Groups()
        {
            // Builds one ClassRoom group per imported class, with GroupGUID set to the class Id.
            // The member methods later use that GUID to find this group among existing groups.
            return _dataModel.Classes.Select(s => new clsGroup
            {
                GroupNameAndType = new clsGroupNameAndType
                {
                    GroupName = s.GroupName,
                    GroupType = Definitions.GroupType.ClassRoom,
                    GroupGUID = s.Id
                },
                GroupMembers = s.Students?
                    .Where(ss => _dataModel.Students.Select(sss => sss.Id).Contains(ss))
                    .Select(student => MakeGroupMember(_dataModel.ExtractStudentNameFromId(student)))
                    .ToList(),
                GroupPolicies = DefaultPolicies.Names(s.GroupName)
                    .Select(name => new clsGroupPolicy
                    {
                        PolicyName = name,
                        PolicyStatus = PolicyState.Enabled
                    }).ToList()
            });
        }

        /// <summary>
        /// Returns the rights that need saving. An admin's freshly built entry replaces any teacher
        /// or stripped entry with the same name under IsSameAs. For example, with teacher rights
        /// for "jdoe" and "asmith" and admin "JDoe", the result holds asmith's entry followed by
        /// the admin entry for JDoe.
        /// </summary>
        public IEnumerable<clsAccessRight2> GetCombinedAccessRights(
            IReadOnlyCollection<clsAccessRight2> currentAccessRights,
            IEnumerable<string> adminUsers)
        {
            var modifiedRights = ModifiedAccessRights(currentAccessRights);
            var adminUsersRights = GetAccessRightsForAdminUsers(currentAccessRights, adminUsers);
            return modifiedRights
                .Where(teacher => adminUsersRights.All(admins => !admins.EntityName.IsSameAs(teacher.EntityName)))
                .Concat(adminUsersRights);
        }

        /// <summary>
        /// Combines new or updated entries for teachers who have imported classes with entries for
        /// every other user, which lose their Clever group and policy access.
        /// </summary>
        public IEnumerable<clsAccessRight2> ModifiedAccessRights(IReadOnlyCollection<clsAccessRight2> existingRights)
        {
            return GetAccessRightsForTeachers(existingRights)
                .Concat(GetAccessRightsForNonCleverUsersWithCleverAccessRemoved(existingRights));
        }

        /// <summary>
        /// Grants each listed admin full access to every imported class and its default policies.
        /// Admins without an existing rights entry are skipped, and no admin entries are produced
        /// when there are no imported classes.
        /// </summary>
        public IEnumerable<clsAccessRight2> GetAccessRightsForAdminUsers(
            IReadOnlyCollection<clsAccessRight2> existingAccessRightsList,
            IEnumerable<string> adminUsers)
        {
            var cleverClasses = _dataModel.Classes.ToList();
            if (!cleverClasses.Any())
            {
                yield break;
            }
            var cleverGroupNames = cleverClasses.Select(r => r.GroupName).ToList();

            foreach (var adminUser in adminUsers)
            {
                // This is rebuilt on each pass, so every admin receives its own group access
                // objects.
                var groupsConsoleCanAccess = BuildAdminGroupAccess(cleverGroupNames).ToList();
                var policiesConsoleCanAccess = BuildPoliciesAccessRights(groupsConsoleCanAccess).ToList();
                var existingRightsForAdminUser =
                    existingAccessRightsList.FirstOrDefault(e=>e.EntityName.IsSameAs(adminUser));
                if (existingRightsForAdminUser != null)
                {
                    var adminGroupAccessResult = MergeGroupAccessRights(
                        existingRightsForTeacher: existingRightsForAdminUser,
                        cleverGroupsTeacherCanAccessFromImport: groupsConsoleCanAccess);
                    var adminPolicyAccessResult = MergePolicyAccessRights(
                        existingRightsForTeacher: existingRightsForAdminUser,
                        policiesTeacherCanAccessFromImport: policiesConsoleCanAccess);

                    // Admin entries are yielded even when nothing changed, unlike teacher entries,
                    // which are only yielded when the merge reports changes.
                    yield return UpdateAccessRightsForAdminUsers(
                        existingRightsForAdminUser,
                        adminUser,
                        adminGroupAccessResult.AccessRights.ToList(),
                        adminPolicyAccessResult.AccessRights.ToList());
                }
            }
        }

        /// <summary>
        /// Returns the sections minus every section that shares a case-insensitive name with one
        /// whose name, after DistinguishGroupNames, matches an existing non-Clever group. It
        /// records the dropped names as a side effect.
        /// </summary>
        private IEnumerable<Section> FilterConflictingSections(
            IEnumerable<Section> sectionsCollection)
        {
            var preFilterClassSections = sectionsCollection.ToList();
            Log.InfoFormat("Grouping {0} Clever section names case insensitively", preFilterClassSections.Count);
            // Because this query is deferred, it is re-evaluated against _currentGroups on every
            // Contains call below.
            var nonCleverGroupNames = _currentGroups.Where(g => !g.IsCleverGroup()).Select(g => g.Name);
            var classSectionsGroupedByName = preFilterClassSections
                .GroupBy(cl => cl.Name, StringComparer.InvariantCultureIgnoreCase).ToList();

            Log.Info(@"Searching for Clever sections with the same name as an existing group");
            var sectionsGroupedByIdWithExistingIdDistinguishedWithCounter =
                classSectionsGroupedByName.SelectMany(CleverSectionNameDistinguisher.DistinguishGroupNames);

            var sectionsWithConflictingGroupNames = sectionsGroupedByIdWithExistingIdDistinguishedWithCounter
                .Where(s => nonCleverGroupNames.Contains(s.Name, StringComparer.InvariantCultureIgnoreCase))
                .ToList();

            // Drops whole name groups, not just the clashing section. If sections 1 "Math" and 2
            // "math" form one group and either comes out of the distinguisher named like a
            // non-Clever group, both 1 and 2 are removed.
            var conflictingSections =
                classSectionsGroupedByName.Where(grouping => grouping.Any(s =>
                    sectionsWithConflictingGroupNames.Any(so => s.Id == so.Id)))
                    .SelectMany(grouping => grouping).ToList();

            StoreConflictingGroupsStatus(conflictingSections);

            Log.Info("Returning Clever sections with no name conflict");

            // Removal matches by section Id, so sections with equal names but different ids are
            // kept unless their name group was marked as conflicting.
            return preFilterClassSections.Except(conflictingSections, SectionIdEqualityComparer.Comparer);
        }

        private void StoreConflictingGroupsStatus(IReadOnlyCollection<Section> conflictingSections)
        {
            // Names can repeat when several dropped sections share a name. The projection is over
            // a materialised list, so later reads see the same values.
            _conflictingGroupNames = conflictingSections.Select(s => s.Name);
            var conflictingNames = _conflictingGroupNames.ToList();
            if (conflictingNames.Any())
            {
                Log.WarnFormat("Sections not imported. They conflict with existing non-clever groups: {0}",
                    string.Join(", ", conflictingNames.Select(s => $"'{s}'")));
            }
            else
            {
                Log.Info("No section name conflicts found");
            }
        }

        //now works by finding all the classes a Teacher has and assigns access to them.
        private IEnumerable<clsAccessRight2> GetAccessRightsForTeachers(
            IReadOnlyCollection<clsAccessRight2> existingAccessRightsList)
        {
            // Teachers with no imported classes yield nothing here. Their Clever access is
            // stripped instead by GetAccessRightsForNonCleverUsersWithCleverAccessRemoved, which
            // builds its teacher list only from classes.
            foreach (var teacher in _dataModel.Teachers.Select(t => t.Id))
            {
                var teachersClasses = _dataModel.Classes.Where(t => t.Teachers.Contains(teacher)).ToList();
                if (teachersClasses.Any())
                {
                    var entityName = _dataModel.GetTeacherNameFromId(teacher);
                    var cleverGroupNames = teachersClasses.Select(r => r.GroupName).ToList();
                    // The import grants access to each of the teacher's class groups together with
                    // the default policies of those groups.
                    var groupsTeacherCanAccess = BuildGroupAccess(cleverGroupNames).ToList();
                    var policiesConsoleCanAccess = BuildPoliciesAccessRights(groupsTeacherCanAccess).ToList();
                    var existingRightsForTeacher =
                        existingAccessRightsList.FirstOrDefault(e => e.EntityName.IsSameAs(entityName));
                    // A teacher with no matching entry under IsSameAs gets a brand-new entry. An
                    // existing entry is merged instead.
                    if (existingRightsForTeacher == null)
                    {
                        yield return CreateAccessRights(
                            entityName,
                            groupsTeacherCanAccess,
                            policiesConsoleCanAccess);
                    }
                    else
                    {
                        AccessMergeResult<clsGroupsAccess> groupAccessResult = MergeGroupAccessRights(
                            existingRightsForTeacher: existingRightsForTeacher,
                            cleverGroupsTeacherCanAccessFromImport: groupsTeacherCanAccess);
                        AccessMergeResult<clsPolicyAccess> policyAccessResult = MergePolicyAccessRights(
                            existingRightsForTeacher: existingRightsForTeacher,
                            policiesTeacherCanAccessFromImport: policiesConsoleCanAccess);

                        // True when the stored BasicConsole differs from the template, which
                        // forces a rewrite even if group and policy access already match the
                        // import.
                        var updatedAccessRights = IsTeacherAccessRightsSameAsTemplate(existingRightsForTeacher);

                        // Unchanged teachers are left out of the result entirely, so callers only
                        // receive entries that need saving.
                        if ((groupAccessResult.HasChanges || policyAccessResult.HasChanges) || updatedAccessRights)
                        {
                            yield return UpdateAccessRights(
                                existingRightsForTeacher,
                                entityName,
                                groupAccessResult.AccessRights.ToList(),
                                policyAccessResult.AccessRights.ToList());
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Every extended right is Yes regardless of the injected provider, so admin access stays
        /// full even when teachers are given a narrower template.
        /// </summary>
        private IEnumerable<clsGroupsAccess> BuildAdminGroupAccess(IEnumerable<string> groupNames)
        {
            return groupNames.Select(name => new clsGroupsAccess
            {
                GroupName = name,
                AccessType = AccessType.Granted,
                ExtendedAccessRights = new clsGroupsAccess.clsExtendedGroupAccessRights
                {
                    DeleteGroup = AnswerType.Yes,
                    ManageClassRoomLayout = AnswerType.Yes,
                    ManageGroupAccessRights = AnswerType.Yes,
                    ManageGroupColour = AnswerType.Yes,
                    ManageGroupMembers = AnswerType.Yes,
                    ManageGroupName = AnswerType.Yes,
                    ManageGroupPolicies = AnswerType.Yes,
                    ManageGroupSettings = AnswerType.Yes
                }
            });
        }

        private bool IsTeacherAccessRightsSameAsTemplate(clsAccessRight2 existingRightsForTeacher)
        {
            // After SetConsoleAccessRights has written the template, this returns false on later
            // runs as long as the provider keeps returning the same BasicConsole.
            return existingRightsForTeacher.BasicConsole != _defaultConsoleAccessRightsProvider().BasicConsole;
        }

        /// <summary>
        /// Returns the existing policy list unchanged with HasChanges false, unless the teacher's
        /// current Clever policy set differs from the imported one. In that case non-Clever
        /// policies are kept and the imported ones are appended.
        /// </summary>
        private AccessMergeResult<clsPolicyAccess> MergePolicyAccessRights(
            clsAccessRight2 existingRightsForTeacher, 
            IReadOnlyCollection<clsPolicyAccess> policiesTeacherCanAccessFromImport)
        {
            var existingPolicyAccesses = existingRightsForTeacher.PoliciesConsoleCanAccess;
            // Counts as current Clever policies only those whose group name, taken from the policy
            // name, belongs to an existing group for which IsCleverGroup is true.
            var cleverPoliciesTeacherCanAccessCurrently =
                FindCleverPoliciesUserCanAccessCurrently(_currentGroups, existingRightsForTeacher);
            var policyAccessIsChanged = PolicyAccessIsChanged(policiesTeacherCanAccessFromImport,
                cleverPoliciesTeacherCanAccessCurrently);

            if (policyAccessIsChanged)
            {
                existingPolicyAccesses = GetMergedPolicyAccess(existingRightsForTeacher, policiesTeacherCanAccessFromImport).ToList();
            }

            return new AccessMergeResult<clsPolicyAccess>(policyAccessIsChanged, existingPolicyAccesses);
        }

        /// <summary>
        /// Works the same way as the policy merge but for groups. Current Clever access means
        /// entries naming an existing Clever group by exact, case-sensitive name.
        /// </summary>
        private AccessMergeResult<clsGroupsAccess> MergeGroupAccessRights(
            clsAccessRight2 existingRightsForTeacher,
            IReadOnlyCollection<clsGroupsAccess> cleverGroupsTeacherCanAccessFromImport)
        {
            var existingGroupAccesses = existingRightsForTeacher.GroupsConsoleCanAccess;
            var cleverGroupNamesTeacherCanAccessCurrently =
                FindCleverGroupsUserCanAccessCurrently(existingRightsForTeacher);
            var groupAccessIsChanged = GroupAccessIsChanged(cleverGroupsTeacherCanAccessFromImport,
                cleverGroupNamesTeacherCanAccessCurrently);
            if (groupAccessIsChanged)
            {
                // Entries for group names absent from _currentGroups are neither Clever nor
                // non-Clever, so they disappear whenever the merge rewrites the list.
                existingGroupAccesses = GetMergedGroupAccess(existingRightsForTeacher, cleverGroupsTeacherCanAccessFromImport).ToList();
            }
            return new AccessMergeResult<clsGroupsAccess>(groupAccessIsChanged, existingGroupAccesses);
        }

        private IEnumerable<clsPolicyAccess> GetMergedPolicyAccess(clsAccessRight2 existingRightsForTeacher, IEnumerable<clsPolicyAccess> cleverPoliciesTeacherCanAccessFromImport)
        {
            var nonCleverGroupsForTeacher = FindNonCleverPoliciesTeacherCanAccess(existingRightsForTeacher).ToList();
            return nonCleverGroupsForTeacher
                .Concat(cleverPoliciesTeacherCanAccessFromImport).ToList();
        }

        /// <summary>
        /// Keeps policies tied to existing non-Clever groups, deduplicated by
        /// PolicyAccessNameComparer, followed by every policy that is not a default group policy,
        /// whichever group it belongs to.
        /// </summary>
        private IEnumerable<clsPolicyAccess> FindNonCleverPoliciesTeacherCanAccess(
            clsAccessRight2 existingRightsForTeacher)
        {
            var cleverUserPolicyAccesses = existingRightsForTeacher.PoliciesConsoleCanAccess
                .Where(g => _currentGroups
                    .Any(ge => !ge.IsCleverGroup() && 
                    g.GetGroupNameFromPolicyName() == ge.GroupNameAndType.GroupName));

            var nonCleverActiveUserPolicyAccesses = existingRightsForTeacher.PoliciesConsoleCanAccess
                .Where(g => !g.PolicyIsDefaultGroupPolicy);

            return new HashSet<clsPolicyAccess>(cleverUserPolicyAccesses, new PolicyAccessNameComparer())
                .Concat(nonCleverActiveUserPolicyAccesses);
        }

        private static bool PolicyAccessIsChanged(
            IEnumerable<clsPolicyAccess> cleverPoliciesTeacherCanAccessFromImport,
            IEnumerable<clsPolicyAccess> cleverPoliciesTeacherCanAccessCurrently)
        {
            // Sorting both sides by name makes order irrelevant but keeps duplicates significant.
            // Import [B, A] against current [A, B] is unchanged, while import [A] against current
            // [A, A] counts as changed.
            return !cleverPoliciesTeacherCanAccessFromImport
                .OrderBy(c => c.PolicyName)
                .SequenceEqual(cleverPoliciesTeacherCanAccessCurrently.OrderBy(c => c.PolicyName),
                    new PolicyAccessComparer());
        }

        private static IEnumerable<clsPolicyAccess> FindCleverPoliciesUserCanAccessCurrently(
            IReadOnlyCollection<clsGroup> existingGroupsList,
            clsAccessRight2 existingRightsForTeacher)
        {
            return existingRightsForTeacher.PoliciesConsoleCanAccess
                .Where(g => existingGroupsList
                    .Any(ge => ge.IsCleverGroup() && g.GetGroupNameFromPolicyName() == ge.GroupNameAndType.GroupName));
        }

        private IEnumerable<clsAccessRight2> GetAccessRightsForNonCleverUsersWithCleverAccessRemoved(
            IEnumerable<clsAccessRight2> existingAccessRightsList)
        {
            // Teacher names come from the teachers of imported classes only. Ids that resolve to
            // null or empty names are ignored.
            var entityNamesForCurrentTeachers = _dataModel.Classes
                .SelectMany(cl => cl.Teachers)
                .Distinct()
                .Select(_dataModel.GetTeacherNameFromId)
                .Where(n => !string.IsNullOrEmpty(n));

            // Matching here uses current-culture case-insensitive comparison. Every user not in
            // that list is checked, including admins, whose entries GetCombinedAccessRights later
            // replaces.
            var usersAccessRightsWithoutAnyMatchingTeachers = existingAccessRightsList
                .Where(user => !entityNamesForCurrentTeachers.Contains(user.EntityName, StringComparer.CurrentCultureIgnoreCase));
            foreach (var existingRightsForTeacher in usersAccessRightsWithoutAnyMatchingTeachers)
            {
                var cleverGroupNamesTeacherCanAccessCurrently =
                    FindCleverGroupsUserCanAccessCurrently(existingRightsForTeacher).ToList();
                var cleverPoliciesTeacherCanAccessCurrently = FindCleverPoliciesUserCanAccessCurrently(_currentGroups, existingRightsForTeacher).ToList();
                // Users with no current Clever group or policy access are skipped, so untouched
                // entries are not returned for saving.
                if (cleverGroupNamesTeacherCanAccessCurrently.Any() || cleverPoliciesTeacherCanAccessCurrently.Any())
                {
                    yield return existingRightsForTeacher.RemoveSelectAccessRights(cleverGroupNamesTeacherCanAccessCurrently, cleverPoliciesTeacherCanAccessCurrently);
                }
            }
        }


        private IEnumerable<clsGroupsAccess> GetMergedGroupAccess(
            clsAccessRight2 existingRightsForTeacher, IEnumerable<clsGroupsAccess> cleverGroupsTeacherCanAccessFromImport)
        {
            var nonCleverGroupsForTeacher = FindNonCleverGroupsTeacherCanAccess(existingRightsForTeacher).ToList();
            return nonCleverGroupsForTeacher
                .Concat(cleverGroupsTeacherCanAccessFromImport).ToList();
        }

        private static bool GroupAccessIsChanged(IEnumerable<clsGroupsAccess> cleverGroupNamesTeacherCanAccessFromImport,
            IEnumerable<clsGroupsAccess> cleverGroupNamesTeacherCanAccessCurrently)
        {
            // Uses the same ordering and duplicate rule as PolicyAccessIsChanged, comparing
            // entries with GroupComparer.
            return !cleverGroupNamesTeacherCanAccessFromImport.OrderBy(c => c.GroupName)
                .SequenceEqual(cleverGroupNamesTeacherCanAccessCurrently.OrderBy(c => c.GroupName), new GroupComparer());
        }

        private IEnumerable<clsGroupsAccess> FindNonCleverGroupsTeacherCanAccess(
            clsAccessRight2 existingRightsForTeacher)
        {
            // Group names are compared with ordinal ==, so a case difference from the existing
            // group name makes the entry match neither this filter nor the Clever one.
            return existingRightsForTeacher.GroupsConsoleCanAccess
                .Where(g => _currentGroups
                    .Any(e => !e.IsCleverGroup() && e.GroupNameAndType.GroupName == g.GroupName));
        }

        private IEnumerable<clsGroupsAccess> FindCleverGroupsUserCanAccessCurrently(
            clsAccessRight2 existingRightsForTeacher)
        {
            return existingRightsForTeacher.GroupsConsoleCanAccess
                .Where(g => _currentGroups.Any(e => e.IsCleverGroup() && e.GroupNameAndType.GroupName == g.GroupName));
        }

        private clsAccessRight2 CreateAccessRights(string entityName,
            List<clsGroupsAccess> groupsConsoleCanAccess, List<clsPolicyAccess> policiesConsoleCanAccess)
        {
            var accessRights = new clsAccessRight2
            {
                EntityName = entityName
            };
            SetConsoleAccessRights(
                groupsConsoleCanAccess,
                policiesConsoleCanAccess,
                accessRights);
            return accessRights;
        }

        private clsAccessRight2 UpdateAccessRights(
            clsAccessRight2 accessRights,
            string entityName,
            List<clsGroupsAccess> groupsConsoleCanAccess,
            List<clsPolicyAccess> policiesConsoleCanAccess)
        {
            // Changes go onto the object returned by Clone rather than onto the passed entry,
            // which leaves the caller's existing list as it was.
            var accessRightsClone = accessRights.Clone();
            SetConsoleAccessRights(groupsConsoleCanAccess,
                policiesConsoleCanAccess,
                accessRightsClone);
            return accessRightsClone;
        }

        private void SetConsoleAccessRights(List<clsGroupsAccess> groupsConsoleCanAccess, 
            List<clsPolicyAccess> policiesConsoleCanAccess,
            clsAccessRight2 accessRights)
        {
            // Replaces both lists and turns on console access. BasicConsole is reset to the
            // template so the next template check sees no difference.
            accessRights.GroupsConsoleCanAccess = groupsConsoleCanAccess;
            accessRights.PoliciesConsoleCanAccess = policiesConsoleCanAccess;
            accessRights.CanAccessTaltetraConsole = true;
            accessRights.BasicConsole = _defaultConsoleAccessRightsProvider().BasicConsole;
        }

        private clsAccessRight2 UpdateAccessRightsForAdminUsers(
           clsAccessRight2 accessRights,
           string entityName,
           List<clsGroupsAccess> groupsConsoleCanAccess,
           List<clsPolicyAccess> policiesConsoleCanAccess)
        {
            // Like UpdateAccessRights, the changes are made on the clone and not on the passed
            // entry.
            var accessRightsClone = accessRights.Clone();
            SetConsoleAccessRightsForAdminUsers(entityName,
                groupsConsoleCanAccess,
                policiesConsoleCanAccess,
                accessRightsClone);
            return accessRightsClone;
        }

        private void SetConsoleAccessRightsForAdminUsers(
            string entityName,
            List<clsGroupsAccess> groupsConsoleCanAccess,
            List<clsPolicyAccess> policiesConsoleCanAccess,
            clsAccessRight2 accessRights)
        {
            // The name is set to the admin name as supplied by the caller, so its casing replaces
            // the stored one. BasicConsole is left untouched for admins.
            accessRights.EntityName = entityName;
            accessRights.GroupsConsoleCanAccess = groupsConsoleCanAccess;
            accessRights.PoliciesConsoleCanAccess = policiesConsoleCanAccess;
            accessRights.CanAccessTaltetraConsole = true;
        }

        private IEnumerable<clsGroupsAccess> BuildGroupAccess(IEnumerable<string> groupNames)
        {
            return groupNames.Select(name => new clsGroupsAccess
            {
                GroupName = name,
                AccessType = AccessType.Granted,
                ExtendedAccessRights = _createExtendedAccessRights()
            });
        }

        private static IEnumerable<clsPolicyAccess> BuildPoliciesAccessRights(
            List<clsGroupsAccess> groupsConsoleCanAccess)
        {
            // Expands each granted group into granted access for every default policy of that
            // group, so two groups with three defaults each give six entries.
            return groupsConsoleCanAccess.SelectMany(g =>
                g.GetDefaultGroupPolicies()
                    .Select(p =>
                        new clsPolicyAccess
                        {
                            AccessType = AccessType.Granted,
                            PolicyName = p
                        }));
        }

        /// <summary>
        /// Full-rights template used when no teacher extended rights provider is passed to the
        /// constructor.
        /// </summary>
        public static clsGroupsAccess.clsExtendedGroupAccessRights DefaultExtenedGroupAccessRights()
        {
            return new clsGroupsAccess.clsExtendedGroupAccessRights
            {
                ManageGroupMembers = AnswerType.Yes,
                DeleteGroup = AnswerType.Yes,
                ManageGroupAccessRights = AnswerType.Yes,
                ManageGroupColour = AnswerType.Yes,
                ManageGroupPolicies = AnswerType.Yes,
                ManageClassRoomLayout = AnswerType.Yes,
                ManageGroupName = AnswerType.Yes,
                ManageGroupSettings = AnswerType.Yes
            };
        }

        public WranglerStatus ReadStatus()
        {
            return new WranglerStatus(_dataModel, _conflictingGroupNames);
        }

        /// <summary>
        /// For each imported class whose Id matches an existing group's GUID, lists members tagged
        /// ImportedByClever whose names no longer resolve among the class's students. Classes with
        /// no matching group are skipped, and members added by other means are never reported.
        /// </summary>
        public IEnumerable<GroupMembersWithGroupName> RemovedGroupMembers()
        {
            var groupMembersWithGroupNames = new List<GroupMembersWithGroupName>();

            foreach (var importedClass in _dataModel.Classes)
            {
                var existingGroup = _currentGroups.FirstOrDefault(g => g.GroupNameAndType.GroupGUID == importedClass.Id);

                if (existingGroup != null)
                {
                    var groupExistingMembers = existingGroup.GroupMembers
                        .Where(m => m.MemberWhyAdded == ImportedByClever).ToList();

                    // Except compares names exactly and removes duplicates. For example, existing
                    // imported members [amy, bob] against class usernames [bob, cal] leave [amy]
                    // as removed.
                    var removedUsers = groupExistingMembers
                        .Select(m => m.MemberName)
                        .Except(UsernamesOfStudentsInClass(importedClass)).ToList();

                    if (removedUsers.Any())
                    {
                        groupMembersWithGroupNames.Add(
                            new GroupMembersWithGroupName
                            {
                                GroupName = importedClass.GroupName,
                                GroupMembers = groupExistingMembers.Where(m => removedUsers.Contains(m.MemberName))
                            });
                    }
                }
            }

            return groupMembersWithGroupNames;
        }

        public IEnumerable<GroupMembersWithGroupName> AddedGroupMembers()
        {
            var groupMembersWithGroupNames = new List<GroupMembersWithGroupName>();

            foreach (var importedClass in _dataModel.Classes)
            {
                var existingGroup = _currentGroups.FirstOrDefault(g => g.GroupNameAndType.GroupGUID == importedClass.Id);

                if (existingGroup != null)
                {
                    var groupExistingMembers = existingGroup.GroupMembers
                        .Where(m => m.MemberWhyAdded == ImportedByClever).ToList();

                    // The comparison is only against Clever-tagged members, so a student already
                    // in the group under another MemberWhyAdded value is still reported as added.
                    // With class [bob, cal] and imported members [amy, bob], this reports [cal].
                    var addedUsers = UsernamesOfStudentsInClass(importedClass)
                        .Except(groupExistingMembers.Select(m => m.MemberName)).ToList();

                    if (addedUsers.Any())
                    {
                        groupMembersWithGroupNames.Add(
                            new GroupMembersWithGroupName
                            {
                                GroupName = importedClass.GroupName,
                                GroupMembers = addedUsers.Select(MakeGroupMember)
                            });
                    }
                }
            }

            return groupMembersWithGroupNames;
        }

        private IEnumerable<string> UsernamesOfStudentsInClass(CleverDataModel.Class importedClass)
        {
            // Student ids that the model cannot resolve to a name yield null and are dropped, so
            // they count as neither added nor present.
            return importedClass.Students.Select(_dataModel.ExtractStudentNameFromId)
                .Where(username => username != null);
        }

        /// <summary>
        /// The ImportedByClever tag set here is what later runs use to tell imported members apart
        /// from manually added ones.
        /// </summary>
        private static clsGroupMember MakeGroupMember(string student)
        {
            return new clsGroupMember
            {
                MemberName = student,
                MemberWhyAdded = ImportedByClever
            };
        }
    }
}
