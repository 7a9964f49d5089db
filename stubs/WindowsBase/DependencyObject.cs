// Stand-in for WPF's dependency properties (WindowsBase: DependencyObject, DependencyProperty with its
// attached properties, PropertyMetadata, PropertyChangedCallback, CoerceValueCallback, DependencyPropertyChangedEventArgs) for runs under
// Mono, whose own WindowsBase refuses null for a property of a reference type. Values are kept per
// object; an unset property reads its metadata default, else the type's default; a set value goes through
// the property's coerce callback, and the coerced value is kept; a change calls the property's callback.
using System.Collections.Generic;

namespace System.Windows
{
    public delegate void PropertyChangedCallback(DependencyObject d, DependencyPropertyChangedEventArgs e);
    public delegate object CoerceValueCallback(DependencyObject d, object baseValue);

    public class PropertyMetadata
    {
        public PropertyMetadata() { }
        public PropertyMetadata(object defaultValue) { DefaultValue = defaultValue; }
        public PropertyMetadata(PropertyChangedCallback propertyChangedCallback) { PropertyChangedCallback = propertyChangedCallback; }
        public PropertyMetadata(object defaultValue, PropertyChangedCallback propertyChangedCallback)
        {
            DefaultValue = defaultValue;
            PropertyChangedCallback = propertyChangedCallback;
        }
        public object DefaultValue { get; set; }
        public PropertyChangedCallback PropertyChangedCallback { get; set; }
        public CoerceValueCallback CoerceValueCallback { get; set; }
    }

    public sealed class DependencyProperty
    {
        /// <summary>
        /// Unlike WPF, no check is made here. WPF throws ArgumentException when a name is
        /// registered twice for one owner type, or when the metadata default does not fit the
        /// property type, such as an explicit null default for a value type. This stub makes a new
        /// property each time and fills a null default of a value type with that type's default.
        /// </summary>
        private DependencyProperty(string name, Type propertyType, Type ownerType, PropertyMetadata metadata)
        {
            Name = name;
            PropertyType = propertyType;
            OwnerType = ownerType;
            DefaultMetadata = metadata ?? new PropertyMetadata();
            if (DefaultMetadata.DefaultValue == null && propertyType.IsValueType)
                DefaultMetadata.DefaultValue = Activator.CreateInstance(propertyType);
        }

        public string Name { get; }
        public Type PropertyType { get; }
        public Type OwnerType { get; }
        public PropertyMetadata DefaultMetadata { get; }

        public static DependencyProperty Register(string name, Type propertyType, Type ownerType) =>
            new DependencyProperty(name, propertyType, ownerType, null);

        public static DependencyProperty Register(string name, Type propertyType, Type ownerType, PropertyMetadata typeMetadata) =>
            new DependencyProperty(name, propertyType, ownerType, typeMetadata);

        public static DependencyProperty RegisterAttached(string name, Type propertyType, Type ownerType, PropertyMetadata defaultMetadata) =>
            new DependencyProperty(name, propertyType, ownerType, defaultMetadata);

        public override string ToString() => Name;
    }

    /// <summary>A struct, as in WPF: callbacks compiled against WPF take it by value.</summary>
    public struct DependencyPropertyChangedEventArgs
    {
        public DependencyPropertyChangedEventArgs(DependencyProperty property, object oldValue, object newValue)
        {
            Property = property;
            OldValue = oldValue;
            NewValue = newValue;
        }
        public DependencyProperty Property { get; }
        public object OldValue { get; }
        public object NewValue { get; }
    }

    public class DependencyObject
    {
        private readonly Dictionary<DependencyProperty, object> values = new Dictionary<DependencyProperty, object>();

        public object GetValue(DependencyProperty dp) =>
            values.TryGetValue(dp, out var v) ? v : dp.DefaultMetadata.DefaultValue;

        /// <summary>
        /// In WPF a DependencyObject belongs to the thread that made it, and SetValue from another
        /// thread throws InvalidOperationException. This stub accepts calls from any thread.
        /// </summary>
        public void SetValue(DependencyProperty dp, object value)
        {
            if (value != null && !dp.PropertyType.IsInstanceOfType(value))
                throw new ArgumentException($"'{value}' is not a valid value for property '{dp.Name}'.");
            if (value == null && dp.PropertyType.IsValueType && Nullable.GetUnderlyingType(dp.PropertyType) == null)
                throw new ArgumentException($"null is not a valid value for property '{dp.Name}'.");
            var old = GetValue(dp);
            if (dp.DefaultMetadata.CoerceValueCallback != null) value = dp.DefaultMetadata.CoerceValueCallback(this, value);
            values[dp] = value;
            if (!Equals(old, value))
            {
                dp.DefaultMetadata.PropertyChangedCallback?.Invoke(this, new DependencyPropertyChangedEventArgs(dp, old, value));
                ComponentModel.DependencyPropertyDescriptor.RaiseValueChanged(this, dp);
            }
        }

        /// <summary>
        /// WPF's ClearValue calls the property's changed callback and the value-changed handlers
        /// when the value read changes. Here the stored value is removed without notice, so a
        /// cleared property falls back to its default and no callback or descriptor handler runs.
        /// </summary>
        public void ClearValue(DependencyProperty dp) => values.Remove(dp);
    }
}

namespace System.ComponentModel
{
    /// <summary>A dependency property seen as a property descriptor: the handlers added for an object hear of each change of its value.</summary>
    public sealed class DependencyPropertyDescriptor : PropertyDescriptor
    {
        private static readonly Collections.Generic.Dictionary<Windows.DependencyProperty, DependencyPropertyDescriptor> descriptors = new Collections.Generic.Dictionary<Windows.DependencyProperty, DependencyPropertyDescriptor>();
        private readonly Windows.DependencyProperty property;

        private DependencyPropertyDescriptor(Windows.DependencyProperty property) : base(property.Name, null) { this.property = property; }

        /// <summary>
        /// The targetType is ignored: one descriptor is kept per property and serves every target
        /// type, while WPF looks up the descriptor for the given target type.
        /// </summary>
        public static DependencyPropertyDescriptor FromProperty(Windows.DependencyProperty dependencyProperty, Type targetType)
        {
            if (!descriptors.TryGetValue(dependencyProperty, out var d)) descriptors[dependencyProperty] = d = new DependencyPropertyDescriptor(dependencyProperty);
            return d;
        }

        internal static void RaiseValueChanged(Windows.DependencyObject component, Windows.DependencyProperty dp)
        {
            if (descriptors.TryGetValue(dp, out var d)) d.OnValueChanged(component, EventArgs.Empty);
        }

        public override Type ComponentType => property.OwnerType;
        public override bool IsReadOnly => false;
        public override Type PropertyType => property.PropertyType;
        public override bool CanResetValue(object component) => true;
        public override object GetValue(object component) => ((Windows.DependencyObject)component).GetValue(property);
        public override void ResetValue(object component) => ((Windows.DependencyObject)component).ClearValue(property);
        public override void SetValue(object component, object value) => ((Windows.DependencyObject)component).SetValue(property, value);
        public override bool ShouldSerializeValue(object component) => false;
    }
}
