using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Xml.Serialization;
using TaltetraCommon;

namespace ApplicationDataDLL
{
    public interface IclsPolicies : IEnumerable<clsPolicy>
    {
        bool ChangesNeedSaving { get; set; }
        clsPolicy FindPolicy(string policyName);
        clsPolicy GetPolicyDetails(string policyName, int policyIndex);
        void SaveChanges();
    }

    /// <summary>All policies of the server, kept in Data/Policies.xml as a list of clsPolicy.</summary>
    public class clsPolicies : IclsPolicies
    {
        public const string PoliciesFileName = "Policies.xml";

        private readonly object _lock = new object();
        private readonly string _fileName;
        private List<clsPolicy> _policies = new List<clsPolicy>();

        public clsPolicies(string fileName)
        {
            _fileName = fileName;
            if (fileName != null && File.Exists(fileName))
                _policies = clsXMLSerialise.DeSerialise<List<clsPolicy>>(File.ReadAllText(fileName)) ?? new List<clsPolicy>();
        }

        public bool ChangesNeedSaving { get; set; }

        public List<clsPolicy> CopyOfPolicyList
        {
            get { lock (_lock) return new List<clsPolicy>(_policies); }
        }

        public string PoliciesMD5Hash
        {
            get
            {
                using (var md5 = MD5.Create())
                {
                    var hash = md5.ComputeHash(Encoding.UTF8.GetBytes(PoliciesAsXml()));
                    return BitConverter.ToString(hash).Replace("-", "");
                }
            }
        }

        public void Add(clsPolicy policy)
        {
            lock (_lock) _policies.Add(policy);
            ChangesNeedSaving = true;
        }

        public clsPolicy FindPolicy(string policyName)
        {
            return CopyOfPolicyList.FirstOrDefault(p => p.PolicyName == policyName);
        }

        /// <summary>
        /// The policy at an index of the list, or found by name where the index is -1; a policy
        /// that does not exist gives an empty policy of that name.
        /// </summary>
        public clsPolicy GetPolicyDetails(string policyName, int policyIndex)
        {
            var policies = CopyOfPolicyList;
            var policy = policyIndex >= 0 && policyIndex < policies.Count
                ? policies[policyIndex]
                : policies.FirstOrDefault(p => p.PolicyName == policyName);
            return policy ?? new clsPolicy { PolicyName = policyName };
        }

        public void ForEach(Action<clsPolicy> action)
        {
            CopyOfPolicyList.ForEach(action);
        }

        public void SaveChanges()
        {
            if (_fileName != null)
            {
                Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(_fileName)));
                File.WriteAllText(_fileName, PoliciesAsXml());
            }
            ChangesNeedSaving = false;
        }

        private string PoliciesAsXml()
        {
            return clsXMLSerialise.Serialise(CopyOfPolicyList, null);
        }

        public IEnumerator<clsPolicy> GetEnumerator()
        {
            return CopyOfPolicyList.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }

    /// <summary>A named policy: the allow and block lists and the settings it applies.</summary>
    [Serializable]
    public class clsPolicy
    {
        public string PolicyName { get; set; }

        /// <summary>When the items a lesson put on the allow and block lists run out.</summary>
        public DateTime AllowAndBlockListExpiryTime { get; set; } = DateTime.MaxValue;

        public List<clsAllowListItem> AllowList { get; set; } = new List<clsAllowListItem>();

        public List<clsBlockListItem> BlockList { get; set; } = new List<clsBlockListItem>();

        public List<clsSettingListItem> SettingsList { get; set; } = new List<clsSettingListItem>();

        public List<clsActionListItem> ActionsList { get; set; } = new List<clsActionListItem>();

        /// <summary>The values of the named properties; none where no names are given.</summary>
        public Dictionary<string, object> GetProperties(IEnumerable<string> propertyNames)
        {
            return PropertyValues.Of(this, propertyNames);
        }
    }

    /// <summary>An action a policy performs on its group's members, in minutes since Sunday midnight (-1 for always).</summary>
    [Serializable]
    public class clsActionListItem
    {
        public int PerformActionAt { get; set; }

        public int PerformActionUntil { get; set; }

        public string WhoAddedItem { get; set; }

        public PolicyActionType ActionType { get; set; }

        public string ActionParameters { get; set; }
    }

    internal static class PropertyValues
    {
        /// <summary>The public properties of an object with the given names, by name.</summary>
        internal static Dictionary<string, object> Of(object item, IEnumerable<string> propertyNames)
        {
            var result = new Dictionary<string, object>();
            foreach (var name in propertyNames ?? Enumerable.Empty<string>())
            {
                var property = item.GetType().GetProperty(name);
                if (property != null)
                    result[name] = property.GetValue(item);
            }
            return result;
        }
    }

    [Serializable]
    public class clsAllowListItem
    {
        public string ItemName { get; set; }

        public string WhoAddedItem { get; set; }

        public AnswerType AllowedWebite { get; set; }

        /// <summary>The item as the text that is sent to the clients.</summary>
        public string GetAllowedItemAsString()
        {
            return clsXMLSerialise.Serialise(this, null);
        }
    }

    [Serializable]
    public class clsBlockListItem
    {
        public string ItemName { get; set; }

        public string WhoAddedItem { get; set; }

        public AnswerType BlockedURL { get; set; }

        /// <summary>The item as the text that is sent to the clients.</summary>
        public string GetBlockedItemAsString()
        {
            return clsXMLSerialise.Serialise(this, null);
        }
    }

    /// <summary>One setting a policy applies to its groups, with its value as text.</summary>
    [Serializable]
    public class clsSettingListItem
    {
        public string WhoAddedItem { get; set; }

        public GroupSettingType SettingType { get; set; }

        public string SettingParamaters { get; set; }
    }
}
