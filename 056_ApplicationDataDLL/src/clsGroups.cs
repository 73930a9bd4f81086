using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using TaltetraCommon;

namespace ApplicationDataDLL
{
    public interface IClsGroups : IEnumerable<clsGroup>
    {
        List<clsGroup> CopyOfGroupList { get; }
        clsGroup GroupFromGuid(string groupGuid);
        string GroupGuidFromName(string groupName);
        void RenameGroup(string oldName, string newName);
        void SaveChanges();
    }

    /// <summary>
    /// All groups of the server, kept in one XML file (Data/Groups.xml) as a list of clsGroup.
    /// </summary>
    public class clsGroups : IClsGroups
    {
        public const string GroupsFileName = "Groups.xml";

        private readonly object _lock = new object();
        private readonly string _fileName;
        private readonly clsApplicationData _applicationData;
        private List<clsGroup> _groups = new List<clsGroup>();

        public clsGroups(string fileName, clsApplicationData applicationData = null)
        {
            _fileName = fileName;
            _applicationData = applicationData;
            if (fileName != null && File.Exists(fileName))
                SetGroupsList(clsXMLSerialise.DeSerialise<List<clsGroup>>(File.ReadAllText(fileName)));
        }

        /// <summary>Set where a change still has to be written by SaveChanges.</summary>
        public bool ChangesNeedSaving { get; set; }

        public List<clsGroup> CopyOfGroupList
        {
            get { lock (_lock) return new List<clsGroup>(_groups); }
        }

        /// <summary>MD5 of the groups as saved, so that consoles see when to fetch them again.</summary>
        public string GroupsMD5Hash
        {
            get
            {
                using (var md5 = MD5.Create())
                {
                    var hash = md5.ComputeHash(Encoding.UTF8.GetBytes(GroupsAsXml()));
                    return BitConverter.ToString(hash).Replace("-", "");
                }
            }
        }

        public void SetGroupsList(List<clsGroup> groups)
        {
            lock (_lock)
            {
                _groups = groups ?? new List<clsGroup>();
                _groups.ForEach(g => g.ApplicationData = _applicationData);
            }
        }

        public void Add(clsGroup group)
        {
            group.ApplicationData = group.ApplicationData ?? _applicationData;
            lock (_lock) _groups.Add(group);
            ChangesNeedSaving = true;
        }

        public bool Remove(clsGroup group)
        {
            bool removed;
            lock (_lock) removed = _groups.Remove(group);
            ChangesNeedSaving |= removed;
            return removed;
        }

        public clsGroup GroupFromGuid(string groupGuid)
        {
            return CopyOfGroupList.FirstOrDefault(g => g.GroupGuid == groupGuid);
        }

        public string GroupNameFromGuid(string groupGuid)
        {
            return GroupFromGuid(groupGuid)?.Name;
        }

        public string GroupGuidFromName(string groupName)
        {
            return CopyOfGroupList.FirstOrDefault(g => g.Name == groupName)?.GroupGuid;
        }

        /// <summary>Renames a group and the default policies that carry its name.</summary>
        public void RenameGroup(string oldName, string newName)
        {
            var group = CopyOfGroupList.FirstOrDefault(g => g.Name == oldName);
            if (group == null)
                return;

            group.Name = newName;
            var newPolicyNames = DefaultPolicies.Names(newName).ToList();
            foreach (var oldPolicyName in DefaultPolicies.Names(oldName).Select((name, i) => new { name, i }))
            {
                group.GroupPolicies.Where(p => p.PolicyName == oldPolicyName.name).ToList()
                    .ForEach(p => p.PolicyName = newPolicyNames[oldPolicyName.i]);
                var policy = _applicationData?.Policies?.FindPolicy(oldPolicyName.name);
                if (policy != null)
                {
                    policy.PolicyName = newPolicyNames[oldPolicyName.i];
                    _applicationData.Policies.ChangesNeedSaving = true;
                }
            }
            ChangesNeedSaving = true;
        }

        public void ForEach(Action<clsGroup> action)
        {
            CopyOfGroupList.ForEach(action);
        }

        public void SaveChanges()
        {
            if (_fileName != null)
            {
                Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(_fileName)));
                File.WriteAllText(_fileName, GroupsAsXml());
            }
            ChangesNeedSaving = false;
        }

        private string GroupsAsXml()
        {
            return clsXMLSerialise.Serialise(CopyOfGroupList, null);
        }

        public IEnumerator<clsGroup> GetEnumerator()
        {
            return CopyOfGroupList.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }
}
