/*
 * Holds the editable state of one option set for a WPF view: code, name and description strings,
 * several flags, a base OptSet and a collection of OptGroups. Every member except DynamicObject is
 * a dependency property, so bindings see each change. DynamicObject is a plain field-backed
 * property and raises no notification. The only logic is that setting IsExisting to true through
 * its property also turns IsAutoCode on. The constructor fills every member, so strings start
 * empty and object references start as new, empty instances rather than null.
 */
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.Dynamic;
using System.Windows;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation.Contracts;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Models
{
    public class OptionSet : DependencyObject
    {
        public static DependencyProperty OptionSetCodeProperty = DependencyProperty.Register("OptionSetCode", typeof(string), typeof(OptionSet));
        public static DependencyProperty OptionSetNameProperty = DependencyProperty.Register("OptionSetName", typeof(string), typeof(OptionSet));
        public static DependencyProperty OptionSetDescriptionProperty = DependencyProperty.Register("OptionSetDescription", typeof(string), typeof(OptionSet));
        public static DependencyProperty ForMaterialsProperty = DependencyProperty.Register("ForMaterials", typeof(bool), typeof(OptionSet));
        public static DependencyProperty IsExistingProperty = DependencyProperty.Register("IsExisting", typeof(bool), typeof(OptionSet));
        public static DependencyProperty IsAutoCodeProperty = DependencyProperty.Register("IsAutoCode", typeof(bool), typeof(OptionSet));
        public static DependencyProperty IsAutoNameProperty = DependencyProperty.Register("IsAutoName", typeof(bool), typeof(OptionSet));
        public static DependencyProperty IsChangedProperty = DependencyProperty.Register("IsChanged", typeof(bool), typeof(OptionSet));
        public static DependencyProperty NotExistInProjectProperty = DependencyProperty.Register("NotExistInProject", typeof(bool), typeof(OptionSet));
        public static DependencyProperty OptSetBaseProperty = DependencyProperty.Register("OptSetBase", typeof(OptSet), typeof(OptionSet));
        public static readonly DependencyProperty OptGroupsProperty = DependencyProperty.Register("OptGroups", typeof(ObservableCollection<OptGroup>), typeof(OptionSet));


        public string OptionSetCode
        {
            get { return Conversions.ToString(GetValue(OptionSetCodeProperty)); }
            set { SetValue(OptionSetCodeProperty, value); }
        }

        public string OptionSetName
        {
            get { return Conversions.ToString(GetValue(OptionSetNameProperty)); }
            set { SetValue(OptionSetNameProperty, value); }
        }

        public string OptionSetDescription
        {
            get { return Conversions.ToString(GetValue(OptionSetDescriptionProperty)); }
            set { SetValue(OptionSetDescriptionProperty, value); }
        }

        public bool ForMaterials
        {
            get { return Conversions.ToBoolean(GetValue(ForMaterialsProperty)); }
            set { SetValue(ForMaterialsProperty, value); }
        }

        /// <summary>
        /// WPF bindings and styles write through SetValue directly and skip this setter, so the
        /// IsAutoCode coupling below holds only when code assigns IsExisting through this property.
        /// </summary>
        public bool IsExisting
        {
            get { return Conversions.ToBoolean(GetValue(IsExistingProperty)); }
            set
            {
                // IsAutoCode is set before IsExisting is stored, so a listener reacting to
                // IsExisting already sees IsAutoCode true. Setting false leaves IsAutoCode as it
                // was.
                if (value == true)
                    IsAutoCode = true;
                SetValue(IsExistingProperty, value);
            }
        }

        public bool IsAutoCode
        {
            get { return Conversions.ToBoolean(GetValue(IsAutoCodeProperty)); }
            set { SetValue(IsAutoCodeProperty, value); }
        }

        public bool IsAutoName
        {
            get { return Conversions.ToBoolean(GetValue(IsAutoNameProperty)); }
            set { SetValue(IsAutoNameProperty, value); }
        }

        public bool IsChanged
        {
            get { return Conversions.ToBoolean(GetValue(IsChangedProperty)); }
            set { SetValue(IsChangedProperty, value); }
        }
        
        public bool NotExistInProject
        {
            get { return Conversions.ToBoolean(GetValue(NotExistInProjectProperty)); }
            set { SetValue(NotExistInProjectProperty, value); }
        }

        public ObservableCollection<OptGroup> OptGroups
        {
            get { return (ObservableCollection<OptGroup>)GetValue(OptGroupsProperty); }
            set { SetValue(OptGroupsProperty, value); }
        }

        public OptSet OptSetBase
        {
            get { return (OptSet)GetValue(OptSetBaseProperty); }
            set { SetValue(OptSetBaseProperty, value); }
        }

        /// <summary>
        /// Backing store for an ExpandoObject, so members can be added to it at run time. Changes
        /// to the object, or to this reference, raise no property notification.
        /// </summary>
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private ExpandoObject _DynamicObject;

        public ExpandoObject DynamicObject { get => _DynamicObject; set => _DynamicObject = value; }

        /// <summary>
        /// Assigning IsExisting false leaves IsAutoCode untouched, and IsAutoCode is then cleared
        /// explicitly. A new instance therefore starts with both flags off and ForMaterials on.
        /// </summary>
        public OptionSet()
        {
            ForMaterials = true;
            OptionSetCode = "";
            OptionSetName = "";
            OptionSetDescription = "";
            IsExisting = false;
            IsChanged = false;
            OptSetBase = new OptSet();
            OptGroups = new ObservableCollection<OptGroup>();
            DynamicObject = new ExpandoObject();
            IsAutoCode = false;
            IsAutoName = false;
            NotExistInProject = false;
        }
    }
}
