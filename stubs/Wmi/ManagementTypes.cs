// Stand-in for System.Management (the WMI client library of .NET Framework, which throws
// NotImplementedException under Mono). Only the members the product calls; every query is answered by
// WmiRepository from the instances of the data file (see WmiRepository.cs).
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Threading;

namespace System.Management
{
    public enum ManagementStatus
    {
        NoError = 0,
        Failed = unchecked((int)0x80041001),
        NotFound = unchecked((int)0x80041002),
        InvalidNamespace = unchecked((int)0x8004100E),
        InvalidClass = unchecked((int)0x80041010),
        TypeMismatch = unchecked((int)0x80041005),
        InvalidQuery = unchecked((int)0x80041017),
        MethodNotAvailable = unchecked((int)0x80041055),
    }

    public class ManagementException : SystemException
    {
        private readonly ManagementStatus _errorCode;

        internal ManagementException(ManagementStatus errorCode, string message) : base(message)
        {
            _errorCode = errorCode;
        }

        public ManagementStatus ErrorCode
        {
            get { return _errorCode; }
        }
    }

    public abstract class ManagementQuery
    {
        protected ManagementQuery(string query)
        {
            QueryString = query;
        }

        public virtual string QueryString { get; set; }
    }

    public class ObjectQuery : ManagementQuery
    {
        public ObjectQuery(string query) : base(query) { }
    }

    public class EventQuery : ManagementQuery
    {
        public EventQuery(string query) : base(query) { }
    }

    public class WqlEventQuery : EventQuery
    {
        public WqlEventQuery(string queryString) : base(queryString) { }
    }

    public class ManagementScope
    {
        private readonly string _namespace;

        public ManagementScope() : this(null) { }

        public ManagementScope(string path)
        {
            _namespace = WmiRepository.NormalizeNamespace(path);
        }

        internal string Namespace
        {
            get { return _namespace; }
        }

        public bool IsConnected { get; private set; }

        public void Connect()
        {
            if (!WmiRepository.Load().HasNamespace(_namespace))
                throw new ManagementException(ManagementStatus.InvalidNamespace, "Invalid namespace " + _namespace);
            IsConnected = true;
        }
    }

    public class ManagementObjectSearcher : IDisposable
    {
        private readonly ManagementScope _scope;
        private readonly ObjectQuery _query;

        public ManagementObjectSearcher(string queryString) : this(null, new ObjectQuery(queryString)) { }

        public ManagementObjectSearcher(ManagementScope scope, ObjectQuery query)
        {
            _scope = scope ?? new ManagementScope();
            _query = query;
        }

        public ManagementObjectCollection Get()
        {
            return new ManagementObjectCollection(WmiRepository.Load().Query(_scope.Namespace, _query.QueryString));
        }

        public void Dispose() { }
    }

    public class ManagementObjectCollection : ICollection, IEnumerable, IDisposable
    {
        private readonly List<ManagementObject> _items;

        internal ManagementObjectCollection(List<ManagementObject> items)
        {
            _items = items;
        }

        public int Count
        {
            get { return _items.Count; }
        }

        public bool IsSynchronized
        {
            get { return false; }
        }

        public object SyncRoot
        {
            get { return this; }
        }

        public void CopyTo(Array array, int index)
        {
            ((ICollection)_items).CopyTo(array, index);
        }

        public ManagementObjectEnumerator GetEnumerator()
        {
            return new ManagementObjectEnumerator(_items.GetEnumerator());
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        public void Dispose() { }

        public class ManagementObjectEnumerator : IEnumerator
        {
            private List<ManagementObject>.Enumerator _inner;

            internal ManagementObjectEnumerator(List<ManagementObject>.Enumerator inner)
            {
                _inner = inner;
            }

            public ManagementBaseObject Current
            {
                get { return _inner.Current; }
            }

            object IEnumerator.Current
            {
                get { return _inner.Current; }
            }

            public bool MoveNext()
            {
                return _inner.MoveNext();
            }

            public void Reset()
            {
                throw new NotSupportedException();
            }
        }
    }

    public class PropertyData
    {
        internal PropertyData(string name, object value)
        {
            Name = name;
            Value = value;
        }

        public string Name { get; private set; }

        public object Value { get; set; }
    }

    public class PropertyDataCollection : ICollection, IEnumerable
    {
        private readonly List<PropertyData> _items;

        internal PropertyDataCollection(List<PropertyData> items)
        {
            _items = items;
        }

        public virtual PropertyData this[string propertyName]
        {
            get
            {
                PropertyData p = _items.FirstOrDefault(i => string.Equals(i.Name, propertyName, StringComparison.OrdinalIgnoreCase));
                if (p == null) throw new ManagementException(ManagementStatus.NotFound, "Not found");
                return p;
            }
        }

        public int Count
        {
            get { return _items.Count; }
        }

        public bool IsSynchronized
        {
            get { return false; }
        }

        public object SyncRoot
        {
            get { return this; }
        }

        public void CopyTo(Array array, int index)
        {
            ((ICollection)_items).CopyTo(array, index);
        }

        public PropertyDataEnumerator GetEnumerator()
        {
            return new PropertyDataEnumerator(_items.GetEnumerator());
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        public class PropertyDataEnumerator : IEnumerator
        {
            private List<PropertyData>.Enumerator _inner;

            internal PropertyDataEnumerator(List<PropertyData>.Enumerator inner)
            {
                _inner = inner;
            }

            public PropertyData Current
            {
                get { return _inner.Current; }
            }

            object IEnumerator.Current
            {
                get { return _inner.Current; }
            }

            public bool MoveNext()
            {
                return _inner.MoveNext();
            }

            public void Reset()
            {
                throw new NotSupportedException();
            }
        }
    }

    public class ManagementBaseObject
    {
        private readonly List<PropertyData> _properties;

        internal ManagementBaseObject(string className, List<PropertyData> properties)
        {
            ClassName = className;
            _properties = properties;
        }

        internal string ClassName { get; private set; }

        public virtual PropertyDataCollection Properties
        {
            get { return new PropertyDataCollection(_properties); }
        }

        /// <summary>The property's value; null where the instance holds no value for it.</summary>
        public object this[string propertyName]
        {
            get
            {
                PropertyData p = _properties.FirstOrDefault(i => string.Equals(i.Name, propertyName, StringComparison.OrdinalIgnoreCase));
                return p == null ? null : p.Value;
            }
        }

        internal ManagementObject Copy(List<string> selected)
        {
            return new ManagementObject(ClassName, _properties
                .Where(p => selected == null || selected.Any(s => string.Equals(s, p.Name, StringComparison.OrdinalIgnoreCase)))
                .Select(p => new PropertyData(p.Name, p.Value)).ToList(), ((ManagementObject)this).Methods);
        }
    }

    public class ManagementObject : ManagementBaseObject
    {
        internal ManagementObject(string className, List<PropertyData> properties, Dictionary<string, WmiMethodResult> methods = null)
            : base(className, properties)
        {
            Methods = methods ?? new Dictionary<string, WmiMethodResult>(StringComparer.OrdinalIgnoreCase);
        }

        internal Dictionary<string, WmiMethodResult> Methods { get; private set; }

        /// <summary>Calls a method of the instance: its return value and out parameters are the ones the data file gives it.</summary>
        public object InvokeMethod(string methodName, object[] args)
        {
            WmiMethodResult result;
            if (!Methods.TryGetValue(methodName, out result))
                throw new ManagementException(ManagementStatus.MethodNotAvailable, "Method not available: " + methodName);
            for (int i = 0; args != null && i < args.Length && i < result.OutParameters.Count; i++)
                args[i] = result.OutParameters[i];
            return result.ReturnValue;
        }
    }

    internal sealed class WmiMethodResult
    {
        internal object ReturnValue;
        internal List<string> OutParameters = new List<string>();
    }

    public class ManagementClass : ManagementObject
    {
        private readonly string _namespace;

        public ManagementClass(string path) : base(ClassPart(path), new List<PropertyData>())
        {
            _namespace = path.Contains(":") ? WmiRepository.NormalizeNamespace(path) : WmiRepository.DefaultNamespace;
        }

        private static string ClassPart(string path)
        {
            return path.Substring(path.IndexOf(':') + 1);
        }

        public ManagementObjectCollection GetInstances()
        {
            return new ManagementObjectCollection(WmiRepository.Load().Query(_namespace, "SELECT * FROM " + ClassName));
        }
    }

    public delegate void EventArrivedEventHandler(object sender, EventArrivedEventArgs e);

    public class EventArrivedEventArgs : EventArgs
    {
        internal EventArrivedEventArgs(ManagementBaseObject newEvent)
        {
            NewEvent = newEvent;
        }

        public ManagementBaseObject NewEvent { get; private set; }
    }

    /// <summary>Delivers, once started, each instance of the query's event class in the data file, on a worker thread.</summary>
    public class ManagementEventWatcher : IDisposable
    {
        private readonly EventQuery _query;
        private volatile bool _started;

        public ManagementEventWatcher(EventQuery query)
        {
            _query = query;
        }

        public event EventArrivedEventHandler EventArrived;

        public void Start()
        {
            List<ManagementObject> events = WmiRepository.Load().Query(WmiRepository.DefaultNamespace, _query.QueryString);
            _started = true;
            ThreadPool.QueueUserWorkItem(_ =>
            {
                foreach (ManagementObject e in events)
                {
                    EventArrivedEventHandler handler = EventArrived;
                    if (!_started || handler == null) break;
                    handler(this, new EventArrivedEventArgs(e));
                }
            });
        }

        public void Stop()
        {
            _started = false;
        }

        public void Dispose()
        {
            Stop();
        }
    }
}
