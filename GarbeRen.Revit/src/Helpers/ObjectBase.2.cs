/*
 * Base for objects that raise change notifications through RaisePropertyChanged and can be copied
 * through Clone.
 */
using System;
using System.ComponentModel;

namespace GarbeRen.Revit.Helpers
{
    public abstract class ObjectBase : INotifyPropertyChanged, ICloneable
    {
        #region Construcors

        protected ObjectBase() { }

        #endregion

        #region Events

        /// <summary>
        /// Occurs when a property change is made.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;

        public void RaisePropertyChanged(string propertyName)
        {
            // The handler is copied to a local before the null check, so a subscriber leaving
            // between the check and the call cannot cause a null invocation.
            PropertyChangedEventHandler propertyChangedEvent = this.PropertyChanged;
            if (propertyChangedEvent != null)
                propertyChangedEvent(this, new PropertyChangedEventArgs(propertyName));
        }
        #endregion

        #region ICloneable member
        public object Clone()
        {
            // MemberwiseClone is shallow, so reference fields are shared. The PropertyChanged
            // delegate is copied too, so the clone starts with the same subscribers.
            return this.MemberwiseClone();
        }
        #endregion
    }
}
