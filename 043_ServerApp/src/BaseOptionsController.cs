/*
 * Keeps two copies of an options object: the caller's original and a working copy that form
 * controls bind to. Edits can then be copied onto the original or discarded. Copying goes property
 * by property through reflection into the existing instances, so bindings stay attached to the
 * same working object.
 */
using System.Reflection;
using System.Windows.Forms;
using DevComponents.DotNetBar;

namespace ServerApp
{
    public class BaseOptionsController<T> where T : BaseOptions, new()
    {
        private T _currentOptions = new();
        private T _originalOptions;
        private bool _initialized;

        /// <summary>
        /// Only the first call takes effect; later calls keep the first original.
        /// </summary>
        public void Initialize(T options)
        {
            if (_initialized)
                return;
            _initialized = true;
            _originalOptions = options;
            CopyPropertyValues(ref _originalOptions, ref _currentOptions);
        }

        public void AddBinding(BaseItemControl control, string destinationProperty, string sourceProperty)
        {
            // Binds to the working copy; OnPropertyChanged pushes each edit into it as the value
            // changes.
            control.DataBindings.Add(destinationProperty, _currentOptions, sourceProperty, false, DataSourceUpdateMode.OnPropertyChanged);
        }

        public void ApplyChanges()
        {
            CopyPropertyValues(ref _currentOptions, ref _originalOptions);
        }

        public void ClearChanges()
        {
            CopyPropertyValues(ref _originalOptions, ref _currentOptions);
        }

        /// <summary>
        /// Copy Property Values by reflection iteration<br />
        /// See <see href="https://stackoverflow.com/questions/2870606/c-example-of-what-i-would-like-to-do-is-copy-values-from-one-object-to-another" />
        /// </summary>
        private void CopyPropertyValues(ref T source, ref T destination)
        {
            // Copies public instance properties only, and each needs a public setter.
            // Reference-type values are shared, not cloned.
            var properties = source.GetType().GetProperties(BindingFlags.Public | BindingFlags.Instance);

            foreach (var property in properties)
            {
                var value = property.GetValue(source);
                property.SetValue(destination, value);
            }
        }
    }
}
