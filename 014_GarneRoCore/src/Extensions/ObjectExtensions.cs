using System;
using System.Linq;
using Newtonsoft.Json;

namespace GarneRo.Core.Extensions
{
    public static class ObjectExtensions
    {
        public static string ToJson(this object value, Formatting formatting = Formatting.None)
        {
            return JsonConvert.SerializeObject(value, formatting);
        }

        public static string GetPrettyName(this object value)
        {
            return PrettyName(value.GetType());
        }

        private static string PrettyName(Type type)
        {
            if (!type.IsGenericType)
                return type.Name;

            var name = type.Name.Substring(0, type.Name.IndexOf('`'));
            return name + "<" + string.Join(", ", type.GetGenericArguments().Select(PrettyName)) + ">";
        }
    }
}
