// Stand-in for the WMI service of a Windows host (winmgmt and its CIM repository): the instances it answers
// with are read from an XML file named by the environment variable WMI_DATA_FILE (or the appSetting
// "WmiDataFile"). Queries are WQL and are evaluated here (select list, from, where with AND/OR/NOT,
// = <> != < > <= >=, LIKE, IS [NOT] NULL). File format:
//   <Wmi>
//     <Namespace path="root\SecurityCenter2">        (instances outside a Namespace belong to root\cimv2)
//       <Instance class="AntiVirusProduct">
//         <Property name="displayName">Defender</Property>                 (type defaults to string)
//         <Property name="productState" type="uint32">397568</Property>    (uint8..uint64, sint8..sint64,
//         <Property name="Codes" type="uint16[]"><Item>1</Item></Property>   real32, real64, boolean, datetime)
//         <Method name="GetOwner" returnValue="0"><Out>user</Out><Out>DOMAIN</Out></Method>   (out parameters in order)
//       </Instance>
//     </Namespace>
//   </Wmi>
using System.Collections.Generic;
using System.Configuration;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml.Linq;

namespace System.Management
{
    internal sealed class WmiRepository
    {
        internal const string DefaultNamespace = @"root\cimv2";
        private readonly Dictionary<string, List<ManagementObject>> _byNamespace = new Dictionary<string, List<ManagementObject>>(StringComparer.OrdinalIgnoreCase);

        internal static WmiRepository Load()
        {
            var repo = new WmiRepository();
            repo._byNamespace[DefaultNamespace] = new List<ManagementObject>();
            string file = Environment.GetEnvironmentVariable("WMI_DATA_FILE");
            if (string.IsNullOrEmpty(file))
                file = ConfigurationManager.AppSettings["WmiDataFile"];
            if (string.IsNullOrEmpty(file) || !File.Exists(file))
                return repo;
            XElement root = XDocument.Load(file).Root;
            foreach (XElement inst in root.Elements("Instance"))
                repo.Add(DefaultNamespace, inst);
            foreach (XElement ns in root.Elements("Namespace"))
            {
                string path = NormalizeNamespace((string)ns.Attribute("path"));
                if (!repo._byNamespace.ContainsKey(path))
                    repo._byNamespace[path] = new List<ManagementObject>();
                foreach (XElement inst in ns.Elements("Instance"))
                    repo.Add(path, inst);
            }
            return repo;
        }

        private void Add(string ns, XElement inst)
        {
            var props = new List<PropertyData>();
            foreach (XElement p in inst.Elements("Property"))
            {
                string type = ((string)p.Attribute("type") ?? "string").ToLowerInvariant();
                object value;
                if ((string)p.Attribute("null") == "true")
                    value = null;
                else if (type.EndsWith("[]"))
                {
                    string elemType = type.Substring(0, type.Length - 2);
                    var items = p.Elements("Item").Select(i => Convert(elemType, i.Value)).ToArray();
                    Array arr = Array.CreateInstance(ClrType(elemType), items.Length);
                    for (int i = 0; i < items.Length; i++) arr.SetValue(items[i], i);
                    value = arr;
                }
                else
                    value = Convert(type, p.Value);
                props.Add(new PropertyData((string)p.Attribute("name"), value));
            }
            var methods = new Dictionary<string, WmiMethodResult>(StringComparer.OrdinalIgnoreCase);
            foreach (XElement m in inst.Elements("Method"))
            {
                methods[(string)m.Attribute("name")] = new WmiMethodResult
                {
                    ReturnValue = (uint)m.Attribute("returnValue"),
                    OutParameters = m.Elements("Out").Select(o => o.Value).ToList()
                };
            }
            _byNamespace[ns].Add(new ManagementObject((string)inst.Attribute("class"), props, methods));
        }

        private static Type ClrType(string type)
        {
            switch (type)
            {
                case "uint8": return typeof(byte);
                case "sint8": return typeof(sbyte);
                case "uint16": return typeof(ushort);
                case "sint16": return typeof(short);
                case "uint32": return typeof(uint);
                case "sint32": return typeof(int);
                case "uint64": return typeof(ulong);
                case "sint64": return typeof(long);
                case "real32": return typeof(float);
                case "real64": return typeof(double);
                case "boolean": return typeof(bool);
                case "string":
                case "datetime": return typeof(string);
                default: throw new ManagementException(ManagementStatus.TypeMismatch, "Unknown CIM type " + type);
            }
        }

        private static object Convert(string type, string text)
        {
            Type t = ClrType(type);
            if (t == typeof(bool)) return bool.Parse(text.Trim());
            return System.Convert.ChangeType(t == typeof(string) ? text : text.Trim(), t, CultureInfo.InvariantCulture);
        }

        internal static string NormalizeNamespace(string path)
        {
            if (string.IsNullOrEmpty(path)) return DefaultNamespace;
            path = path.Replace('/', '\\');
            if (path.StartsWith(@"\\"))
            {
                int slash = path.IndexOf('\\', 2);
                path = slash < 0 ? "" : path.Substring(slash + 1);
            }
            int colon = path.IndexOf(':');
            if (colon >= 0) path = path.Substring(0, colon);
            return path.Trim('\\');
        }

        internal bool HasNamespace(string ns)
        {
            return _byNamespace.ContainsKey(ns);
        }

        internal List<ManagementObject> Query(string ns, string wql)
        {
            if (!_byNamespace.ContainsKey(ns))
                throw new ManagementException(ManagementStatus.InvalidNamespace, "Invalid namespace " + ns);
            var q = new WqlParser(wql);
            var result = new List<ManagementObject>();
            foreach (ManagementObject mo in _byNamespace[ns])
            {
                if (!string.Equals(mo.ClassName, q.ClassName, StringComparison.OrdinalIgnoreCase)) continue;
                if (q.Where != null && !q.Where(mo)) continue;
                result.Add(q.Selected == null ? mo.Copy(null) : mo.Copy(q.Selected));
            }
            return result;
        }

        /// <summary>WQL: SELECT * | p1, p2 FROM Class [WHERE condition]</summary>
        private sealed class WqlParser
        {
            private readonly List<string> _tokens = new List<string>();
            private int _pos;
            internal string ClassName;
            internal List<string> Selected;
            internal Func<ManagementBaseObject, bool> Where;

            internal WqlParser(string wql)
            {
                foreach (Match m in Regex.Matches(wql, @"\s*('(?:[^'\\]|\\.)*'|""(?:[^""\\]|\\.)*""|<>|!=|<=|>=|[=<>(),*]|[^\s=<>!(),*'""]+)"))
                    _tokens.Add(m.Groups[1].Value);
                Expect("SELECT");
                if (Peek() == "*") _pos++;
                else
                {
                    Selected = new List<string> { Next() };
                    while (Peek() == ",") { _pos++; Selected.Add(Next()); }
                }
                Expect("FROM");
                ClassName = Next();
                if (Peek() != null)
                {
                    Expect("WHERE");
                    Where = Or();
                    if (Peek() != null) throw Invalid();
                }
            }

            private ManagementException Invalid()
            {
                return new ManagementException(ManagementStatus.InvalidQuery, "Invalid query");
            }

            private string Peek() { return _pos < _tokens.Count ? _tokens[_pos] : null; }

            private string Next()
            {
                if (_pos >= _tokens.Count) throw Invalid();
                return _tokens[_pos++];
            }

            private bool IsKeyword(string kw) { return string.Equals(Peek(), kw, StringComparison.OrdinalIgnoreCase); }

            private void Expect(string kw)
            {
                if (!IsKeyword(kw)) throw Invalid();
                _pos++;
            }

            private Func<ManagementBaseObject, bool> Or()
            {
                var left = And();
                while (IsKeyword("OR")) { _pos++; var l = left; var r = And(); left = o => l(o) || r(o); }
                return left;
            }

            private Func<ManagementBaseObject, bool> And()
            {
                var left = Not();
                while (IsKeyword("AND")) { _pos++; var l = left; var r = Not(); left = o => l(o) && r(o); }
                return left;
            }

            private Func<ManagementBaseObject, bool> Not()
            {
                if (IsKeyword("NOT")) { _pos++; var inner = Not(); return o => !inner(o); }
                if (Peek() == "(")
                {
                    _pos++;
                    var inner = Or();
                    if (Next() != ")") throw Invalid();
                    return inner;
                }
                string prop = Next();
                if (IsKeyword("IS"))
                {
                    _pos++;
                    bool negate = IsKeyword("NOT");
                    if (negate) _pos++;
                    Expect("NULL");
                    return o => (o[prop] == null) != negate;
                }
                bool notLike = IsKeyword("NOT");
                if (notLike) _pos++;
                if (IsKeyword("LIKE"))
                {
                    _pos++;
                    var like = new Regex("^" + LikeToRegex((string)Literal(Next())) + "$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
                    return o => o[prop] != null && like.IsMatch(o[prop].ToString()) != notLike;
                }
                if (notLike) throw Invalid();
                string op = Next();
                object literal = Literal(Next());
                return o => Compare(o[prop], op, literal);
            }

            private object Literal(string token)
            {
                if (token.Length >= 2 && (token[0] == '\'' || token[0] == '"'))
                    return Regex.Replace(token.Substring(1, token.Length - 2), @"\\(.)", "$1");
                if (string.Equals(token, "TRUE", StringComparison.OrdinalIgnoreCase)) return true;
                if (string.Equals(token, "FALSE", StringComparison.OrdinalIgnoreCase)) return false;
                if (string.Equals(token, "NULL", StringComparison.OrdinalIgnoreCase)) return null;
                decimal d;
                if (decimal.TryParse(token, NumberStyles.Float, CultureInfo.InvariantCulture, out d)) return d;
                throw Invalid();
            }

            private static string LikeToRegex(string like)
            {
                var sb = new StringBuilder();
                for (int i = 0; i < like.Length; i++)
                {
                    char c = like[i];
                    if (c == '%') sb.Append(".*");
                    else if (c == '_') sb.Append('.');
                    else if (c == '[')
                    {
                        int end = like.IndexOf(']', i + 1);
                        if (end < 0) { sb.Append(@"\["); continue; }
                        string set = like.Substring(i + 1, end - i - 1);
                        sb.Append('[').Append(set.StartsWith("^") ? "^" + Regex.Escape(set.Substring(1)) : Regex.Escape(set)).Append(']');
                        i = end;
                    }
                    else sb.Append(Regex.Escape(c.ToString()));
                }
                return sb.ToString();
            }

            private bool Compare(object value, string op, object literal)
            {
                if (value == null || literal == null) return false;
                int cmp;
                if (literal is decimal && !(value is string) && !(value is bool))
                    cmp = System.Convert.ToDecimal(value, CultureInfo.InvariantCulture).CompareTo((decimal)literal);
                else if (literal is bool && value is bool)
                    cmp = ((bool)value).CompareTo((bool)literal);
                else
                    cmp = string.Compare(System.Convert.ToString(value, CultureInfo.InvariantCulture),
                                         System.Convert.ToString(literal, CultureInfo.InvariantCulture), StringComparison.OrdinalIgnoreCase);
                switch (op)
                {
                    case "=": return cmp == 0;
                    case "<>":
                    case "!=": return cmp != 0;
                    case "<": return cmp < 0;
                    case ">": return cmp > 0;
                    case "<=": return cmp <= 0;
                    case ">=": return cmp >= 0;
                    default: throw Invalid();
                }
            }
        }
    }
}
