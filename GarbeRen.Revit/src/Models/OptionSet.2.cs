/*
 * Models one option set for editing in WPF: its code, name and description, several state flags,
 * its OptGroup children and an OptSet base, all as dependency properties so bound views follow
 * changes. The constructor gives every value a starting state, with empty strings rather than null
 * and ForMaterials on. The IsExisting setter also changes IsAutoCode, and DynamicObject is a plain
 * field kept outside the property system.
 */
using GarbeRen.Common.Models;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.Dynamic;
using System.Windows;

namespace GarbeRen.Revit.Models
{
    public class OptionSet : DependencyObject
    {
        #region Properties
        /// <summary>
        /// Backing store for DynamicObject; because it is an ordinary field, replacing it raises no
        /// property change notification.
        /// </summary>
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private ExpandoObject _DynamicObject;

        /// <summary>
        /// None of these registrations give metadata, so the property system's defaults are null
        /// for the strings and false for the bools until the constructor overwrites them.
        /// </summary>
        public static DependencyProperty OptionSetCodeProperty = DependencyProperty.Register("OptionSetCode", typeof(string), typeof(OptionSet));
        public static DependencyProperty OptionSetNameProperty = DependencyProperty.Register("OptionSetName", typeof(string), typeof(OptionSet));
        public static DependencyProperty OptionSetDescriptionProperty = DependencyProperty.Register("OptionSetDescription", typeof(string), typeof(OptionSet));
        public static DependencyProperty ForMaterialsProperty = DependencyProperty.Register("ForMaterials", typeof(bool), typeof(OptionSet));
        public static DependencyProperty IsExistingProperty = DependencyProperty.Register("IsExisting", typeof(bool), typeof(OptionSet));
        public static DependencyProperty IsAutoCodeProperty = DependencyProperty.Register("IsAutoCode", typeof(bool), typeof(OptionSet));
        public static DependencyProperty IsAutoNameProperty = DependencyProperty.Register("IsAutoName", typeof(bool), typeof(OptionSet));
        public static DependencyProperty IsChangedProperty = DependencyProperty.Register("IsChanged", typeof(bool), typeof(OptionSet));
        public static DependencyProperty NotExistInProjectProperty = DependencyProperty.Register("NotExistInProject", typeof(bool), typeof(OptionSet));

        public static readonly DependencyProperty OptGroupsProperty = DependencyProperty.Register("OptGroups", typeof(ObservableCollection<OptGroup>), typeof(OptionSet));

        public static DependencyProperty OptSetBaseProperty = DependencyProperty.Register("OptSetBase", typeof(OptSet), typeof(OptionSet));

        public string OptionSetCode
        {
            get { return (string)GetValue(OptionSetCodeProperty); }
            set { SetValue(OptionSetCodeProperty, value); }
        }

        public string OptionSetName
        {
            get { return (string)GetValue(OptionSetNameProperty); }
            set { SetValue(OptionSetNameProperty, value); }
        }

        public string OptionSetDescription
        {
            get { return (string)GetValue(OptionSetDescriptionProperty); }
            set { SetValue(OptionSetDescriptionProperty, value); }
        }

        public bool ForMaterials
        {
            get { return (bool)GetValue(ForMaterialsProperty); }
            set { SetValue(ForMaterialsProperty, value); }
        }

        public bool IsExisting
        {
            get { return (bool)GetValue(IsExistingProperty); }
            // Turning IsExisting on also turns IsAutoCode on, but turning it off leaves IsAutoCode
            // unchanged. This link exists only in this wrapper: a WPF binding or a direct SetValue
            // call on IsExistingProperty skips it, and IsAutoCode then stays as it was.
            set {
                if (value)
                    IsAutoCode = true;

                SetValue(IsExistingProperty, value);
            }
        }

        public bool IsAutoCode
        {
            get { return (bool)GetValue(IsAutoCodeProperty); }
            set { SetValue(IsAutoCodeProperty, value); }
        }

        public bool IsAutoName
        {
            get { return (bool)GetValue(IsAutoNameProperty); }
            set { SetValue(IsAutoNameProperty, value); }
        }

        public bool IsChanged
        {
            get { return (bool)GetValue(IsChangedProperty); }
            set { SetValue(IsChangedProperty, value); }
        }

        public bool NotExistInProject
        {
            get { return (bool)GetValue(NotExistInProjectProperty); }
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

        public ExpandoObject DynamicObject
        {
            get { return _DynamicObject; }
            set { _DynamicObject = value; }
        }
        #endregion

        #region Constructors
        public OptionSet()
        {
            // ForMaterials is the only flag that starts true; every other bool ends up false.
            ForMaterials = true;
            OptionSetCode = "";
            OptionSetName = "";
            OptionSetDescription = "";
            IsExisting = false;
            IsChanged = false;

            // Each instance gets its own new OptSet and its own empty OptGroups collection, so
            // option sets never share them and neither is null after construction.
            OptSetBase = new OptSet();

            OptGroups = new ObservableCollection<OptGroup>();

            DynamicObject = new ExpandoObject();

            // IsAutoCode is set false after IsExisting, so the setter link cannot leave it true
            // here. If this constructor ever made IsExisting true, that assignment would have to
            // come after this line, or this line would turn IsAutoCode off again.
            IsAutoCode = false;
            IsAutoName = false;

            NotExistInProject = false;
        }
        #endregion
    }
}
