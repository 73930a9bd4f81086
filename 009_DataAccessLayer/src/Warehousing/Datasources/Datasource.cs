using DataAccessLayer.Models.Datasources;
using System;
using System.Collections.Generic;

namespace DataAccessLayer.Warehousing.Datasources
{
    public class DatasourceConnectionString : IConnectionString
    {
        private string _ConnectionString;

        public string Password { private get; set; }

        public int Id { get; set; }

        public string Name { get; set; }

        public string ConnectionString
        {
            get
            {
                return this._ConnectionString;
            }
            set
            {
                if (!String.IsNullOrEmpty(Password))
                {
                    this._ConnectionString = SecurityExtensions.Symmetric.AESEncryption.SimpleEncryptWithPassword(value, Password);
                }
                else
                {
                    this._ConnectionString = value;
                }
            }
        }

        public string ConnectionStringUnEncrypted
        {
            get
            {
                if (!String.IsNullOrEmpty(Password))
                {
                    return SecurityExtensions.Symmetric.AESEncryption.SimpleDecryptWithPassword(ConnectionString, Password);
                }
                else
                {
                    return ConnectionString;
                }
            }
        }

        public string Provider { get; set; }

        public DatasourceConnectionString()
        {
        }

        public DatasourceConnectionString(string name, string conString, string provider)
        {
            Name = name;
            ConnectionString = conString;
            Provider = provider;
        }

        public DatasourceConnectionString(string name, string provider)
        {
            Name = name;
            Provider = provider;
        }

        public Dictionary<string, object> ConnectionStringPropMap()
        {
            var map = new Dictionary<string, object>();
            foreach (var pair in ConnectionStringUnEncrypted.Split(';'))
            {
                var parts = pair.Split('=');
                if (parts.Length == 2)
                {
                    map.Add(parts[0], parts[1]);
                }
            }
            return map;
        }

        public T GetPropertyValue<T>(string key)
        {
            var map = ConnectionStringPropMap();
            object value = null;
            if (map.TryGetValue(key, out value))
            {
                return (T)Convert.ChangeType(value, typeof(T));
            }
            return default(T);
        }
    }

    public class Datasource : IDatasource
    {
        public int Id { get; set; }

        public string Name { get; set; }

        public DateTime StartingDateRange { get; set; }

        public DateTime EndingDateRange { get; set; }

        public long SizeInMb { get; set; }

        public DatasourceConnectionString ConnectionString { get; set; }

        public State State { get; set; }

        public bool Active { get; set; }

        public Datasource()
        {
            this.State = State.NoConnectionString;
            this.Active = false;
        }

        public Datasource(string name)
        {
            Name = name;
            this.State = State.NoConnectionString;
            this.Active = false;
        }

        public bool IsValid()
        {
            return (this.ConnectionString != null && this.State == State.Ready);
        }

        public bool ContainsRange(DateTime dateRequired)
        {
            return (dateRequired >= this.StartingDateRange && dateRequired <= this.EndingDateRange);
        }

        public bool ContainsRange(DateTime startDate, DateTime endDate)
        {
            return (startDate >= this.StartingDateRange && endDate <= this.EndingDateRange);
        }

        public override string ToString()
        {
            var output = String.Format("{0}: {1}, ", nameof(Id), Id);
            output += "Name: " + Name + ", ";
            output += String.Format("{0}: {1}, ", nameof(StartingDateRange), StartingDateRange);
            output += String.Format("{0}: {1}, ", nameof(EndingDateRange), EndingDateRange);
            output += String.Format("{0}: {1}, ", nameof(SizeInMb), SizeInMb);
            output += String.Format("{0}: {1}, ", nameof(ConnectionString), ConnectionString);
            output += String.Format("{0}: {1}, ", nameof(State), State);
            output += String.Format("{0}: {1}", nameof(Active), Active);
            return output;
        }
    }
}
