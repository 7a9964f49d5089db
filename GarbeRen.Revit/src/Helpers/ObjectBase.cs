/*
 * Gives bindable objects change notification and copying: subclasses call RaisePropertyChanged
 * after a property changes, and Clone returns a shallow copy.
 */
using System.ComponentModel;

namespace GarbeRen.Revit.Helpers
{
    public abstract class ObjectBase : INotifyPropertyChanged, System.ICloneable
    {
        public event PropertyChangedEventHandler PropertyChanged;

        public void RaisePropertyChanged( string propertyName )
        {
            if ( this.PropertyChanged != null ) {
                this.PropertyChanged( this, new PropertyChangedEventArgs( propertyName ) );
            }
        }

        public object Clone()
        {
            // The copy also shares the original's PropertyChanged subscribers.
            return MemberwiseClone();
        }
    }
}
