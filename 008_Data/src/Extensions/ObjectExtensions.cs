namespace Data.Extensions
{
    /// <summary>
    /// Contains extensions for manipulating objects using reflection prototype to prevent building casing logic on above code.
    /// </summary>
    public static class ObjectExtensions
    {
        public static T GetField<T>(this object @object, string field)
        {
            return (T) @object.GetField(@field);
        }

        public static T GetValue<T>(this object @object, string property)
        {
            return (T) @object.GetValue(property);
        }

        public static object GetValue(this object @object, string property)
        {
            return @object.GetType().GetProperty(property)?.GetValue(@object);
        }

        public static object GetField(this object @object, string field)
        {
            return @object.GetType().GetField(@field)?.GetValue(@object);
        }
    }
}
