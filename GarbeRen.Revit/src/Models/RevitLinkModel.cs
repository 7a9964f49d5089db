/*
 * Wraps Revit link types as WPF dependency properties so they can be bound in a UI. The
 * RevitLinkModel constructor reads a link type once and fills its path, name, status and flags
 * through one of three branches: an external file reference, a host document stored in the cloud,
 * or any other link. RevitLinkTypeModel is a lighter wrapper that holds only the type, its name
 * and its in-session path. Every value lives in the dependency property store, and the getters
 * convert stored values back to their declared types with the VisualBasic Conversions helpers.
 */
using Autodesk.Revit.DB;
using GarbeRen.Common.Models;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;

namespace GarbeRen.Revit.Models
{
    public class RevitLinkModel : DependencyObject
    {
        /// <summary>
        /// Registered without metadata, like every other property in this file, so no change
        /// callback runs and an unset value reads as the type's default.
        /// </summary>
        public static DependencyProperty RevitLinkTypeProperty = DependencyProperty.Register("RevitLinkType", typeof(RevitLinkType), typeof(RevitLinkModel));
        public RevitLinkType RevitLinkType
        {
            get => (RevitLinkType)GetValue(RevitLinkTypeProperty);
            set => SetValue(RevitLinkTypeProperty, value);
        }
        public static DependencyProperty FilePathProperty = DependencyProperty.Register("FilePath", typeof(string), typeof(RevitLinkModel));
        public string FilePath
        {
            get => Conversions.ToString(GetValue(FilePathProperty));
            set => SetValue(FilePathProperty, value);
        }
        public static DependencyProperty OptionSetProperty = DependencyProperty.Register("OptionSet", typeof(OptSet), typeof(RevitLinkModel));
        public OptSet OptionSet
        {
            get => (OptSet)GetValue(OptionSetProperty);
            set => SetValue(OptionSetProperty, value);
        }
        public static DependencyProperty StatusProperty = DependencyProperty.Register("Status", typeof(LinkedFileStatus), typeof(RevitLinkModel));
        public LinkedFileStatus Status
        {
            // The stored enum is converted to an integer and then cast back to LinkedFileStatus.
            get => (LinkedFileStatus)Conversions.ToInteger(GetValue(StatusProperty));
            set => SetValue(StatusProperty, value);
        }
        public static DependencyProperty LinkNameProperty = DependencyProperty.Register("LinkName", typeof(string), typeof(RevitLinkModel));
        public string LinkName
        {
            get => Conversions.ToString(GetValue(LinkNameProperty));
            set => SetValue(LinkNameProperty, value);
        }
        public static DependencyProperty IsExternalFileReferenceProperty = DependencyProperty.Register("IsExternalFileReference", typeof(bool), typeof(RevitLinkModel));
        public bool IsExternalFileReference
        {
            get => Conversions.ToBoolean(GetValue(IsExternalFileReferenceProperty));
            set => SetValue(IsExternalFileReferenceProperty, value);
        }

        public static DependencyProperty ViewGroupsProperty = DependencyProperty.Register("ViewGroups", typeof(ObservableCollection<ViewGroup>), typeof(RevitLinkModel));
        public ObservableCollection<ViewGroup> ViewGroups
        {
            get => (ObservableCollection<ViewGroup>)GetValue(ViewGroupsProperty);
            set => SetValue(ViewGroupsProperty, value);
        }
        public static DependencyProperty IsEnabledProperty = DependencyProperty.Register("IsEnabled", typeof(bool), typeof(RevitLinkModel));
        public bool IsEnabled
        {
            get => Conversions.ToBoolean(GetValue(IsEnabledProperty));
            set => SetValue(IsEnabledProperty, value);
        }

        public static DependencyProperty IsSelectedProperty = DependencyProperty.Register("IsSelected", typeof(bool), typeof(RevitLinkModel));
        public bool IsSelected
        {
            get => Conversions.ToBoolean(GetValue(IsSelectedProperty));
            set => SetValue(IsSelectedProperty, value);
        }

        public static DependencyProperty IsCheckedProperty = DependencyProperty.Register("IsChecked", typeof(bool), typeof(RevitLinkModel));
        public bool IsChecked
        {
            get => Conversions.ToBoolean(GetValue(IsCheckedProperty));
            set => SetValue(IsCheckedProperty, value);
        }

        public static DependencyProperty IsExpandedProperty = DependencyProperty.Register("IsExpanded", typeof(bool), typeof(RevitLinkModel));
        public bool IsExpanded
        {
            get => Conversions.ToBoolean(GetValue(IsExpandedProperty));
            set => SetValue(IsExpandedProperty, value);
        }

        public static DependencyProperty LinkTypeProperty = DependencyProperty.Register("LinkType", typeof(string), typeof(RevitLinkModel));
        public string LinkType
        {
            get => Conversions.ToString(GetValue(LinkTypeProperty));
            set => SetValue(LinkTypeProperty, value);
        }

        public static DependencyProperty CloudModelVisibilityProperty = DependencyProperty.Register("CloudModelVisibility", typeof(Visibility), typeof(RevitLinkModel));
        public Visibility CloudModelVisibility
        {
            // Visibility has a byte as its underlying type, so the stored value is read through a
            // byte conversion and then cast back to the enum.
            get => (Visibility)Conversions.ToByte(GetValue(CloudModelVisibilityProperty));
            set => SetValue(CloudModelVisibilityProperty, value);
        }

        public static DependencyProperty IsCloudModelLinkProperty = DependencyProperty.Register("IsCloudModelLink", typeof(bool), typeof(RevitLinkModel));
        public bool IsCloudModelLink
        {
            get => Conversions.ToBoolean(GetValue(IsCloudModelLinkProperty));
            set => SetValue(IsCloudModelLinkProperty, value);
        }

        /// <summary>
        /// IsEnabled is true for every new model. Status is assigned only in the external-reference
        /// branch and the cloud branch; the last branch leaves it at its default.
        /// </summary>
        public RevitLinkModel(RevitLinkType _rlt, OptSet _ost, Document doc)
        {
            IsEnabled = true;
            RevitLinkType = _rlt;
            OptionSet = _ost;
            if (_rlt.IsExternalFileReference())
            {
                // The model path from the external file reference is turned into a readable string
                // before it is stored.
                FilePath = ModelPathUtils.ConvertModelPathToUserVisiblePath(_rlt.GetExternalFileReference().GetPath());
                Status = _rlt.GetExternalFileReference().GetLinkedFileStatus();
                LinkName = _rlt.Name;
                IsExternalFileReference = true;
            }
            else
                if (_rlt.Document.IsModelInCloud)
                {
                    // This branch runs when the type is not an external file reference and the
                    // document that owns the link type is in the cloud. The path is the in-session
                    // path of the type's RevitLink external resource reference.
                    var ExRef = _rlt.GetExternalResourceReference(ExternalResourceTypes.BuiltInExternalResourceTypes.RevitLink);
                    FilePath = ExRef.InSessionPath;
                    LinkName = _rlt.Name;
                    Status = _rlt.GetLinkedFileStatus();

                    // Searches the passed document for every RevitLinkInstance, so that an
                    // instance belonging to this type can be found.
                    var linkinstances = new FilteredElementCollector(doc);
                    var linkinstlist = linkinstances.OfClass(typeof(RevitLinkInstance)).ToList();

                    try
                        {
                        // Takes the first instance whose name contains the type name. If no
                        // instance matches, First throws, and the catch below handles it. If
                        // GetLinkDocument returns null, reading IsModelInCloud throws and is
                        // caught as well.
                        var linkinsts = linkinstlist
                            .Select(r => (RevitLinkInstance)r)
                            .Where(r => r.Name.Contains(_rlt.Name)).First();
                        var linkdoc = linkinsts.GetLinkDocument();
                        var incloud = linkdoc.IsModelInCloud;
                        // Only ever sets the flag to true. When the linked document is not in the
                        // cloud, the flag keeps its default of false.
                        if (incloud)
                            IsCloudModelLink = true;

                    }
                    catch (Exception ex)
                    {
                        // Any failure while finding the instance or its document marks the link as
                        // not a cloud model and logs a warning instead of stopping construction.
                        this.IsCloudModelLink = false;
                        Logger.LogWarning(ex);

                    }
                    IsExternalFileReference = false;
                }
            else
            {
                // Fallback branch: the path and name come from the type, and Status is never
                // assigned here.
                var ExRef = _rlt.GetExternalResourceReference(ExternalResourceTypes.BuiltInExternalResourceTypes.RevitLink);
                FilePath = ExRef.InSessionPath;
                LinkName = _rlt.Name;
                IsExternalFileReference = false;
            }
            // Every model gets its own empty collection for callers to fill.
            ViewGroups = new ObservableCollection<ViewGroup>();
        }
    }

    /// <summary>
    /// Holds only the link type, its name and its path, with no status or link flags.
    /// </summary>
    public class RevitLinkTypeModel : DependencyObject
    {
        public static DependencyProperty RevitLinkTypeProperty = DependencyProperty.Register("RevitLinkType", typeof(RevitLinkType), typeof(RevitLinkTypeModel));
        public RevitLinkType RevitLinkType
        {
            get => (RevitLinkType)GetValue(RevitLinkTypeProperty);
            set => SetValue(RevitLinkTypeProperty, value);
        }
        public static DependencyProperty NameProperty = DependencyProperty.Register("Name", typeof(string), typeof(RevitLinkTypeModel));
        public string Name
        {
            get => Conversions.ToString(GetValue(NameProperty));
            set => SetValue(NameProperty, value);
        }
        public static DependencyProperty FilePathProperty = DependencyProperty.Register("FilePath", typeof(string), typeof(RevitLinkTypeModel));
        public string FilePath
        {
            get => Conversions.ToString(GetValue(FilePathProperty));
            set => SetValue(FilePathProperty, value);
        }

        /// <summary>
        /// Placeholder instance: the type is null and both strings are empty.
        /// </summary>
        public RevitLinkTypeModel()
        {
            RevitLinkType = null;
            Name = "";
            FilePath = "";
        }

        /// <summary>
        /// The argument must not be null. The path always comes from the RevitLink external
        /// resource reference, whatever kind of link the type is.
        /// </summary>
        public RevitLinkTypeModel(RevitLinkType vss)
        {
            RevitLinkType = vss;
            Name = vss.Name;
            var ExRef = vss.GetExternalResourceReference(ExternalResourceTypes.BuiltInExternalResourceTypes.RevitLink);
            FilePath = ExRef.InSessionPath;
        }
    }
}
