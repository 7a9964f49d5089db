/*
 * Wraps one Revit link type in a WPF dependency object so a view can bind to its path, name,
 * status and UI flags such as selection, check and expansion state. The constructor fills these
 * from the link type in one of three ways. It uses the external file reference when there is one,
 * and otherwise the external resource reference. When the document owning the link is in the
 * cloud, it also searches the given document's link instances to see whether the loaded link is
 * itself a cloud model. Each getter reads the stored dependency value, converting value-typed ones
 * with Visual Basic conversion helpers before casting.
 */
using System.Collections.ObjectModel;
using System.Windows;
using Autodesk.Revit.DB;
using GarbeRen.Common.Models;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Models;

public class RevitLinkModel : DependencyObject
{
    /// <summary>
    /// The properties are registered with no metadata, so none gets a default value here or a
    /// change callback.
    /// </summary>
    public static DependencyProperty RevitLinkTypeProperty =
        DependencyProperty.Register("RevitLinkType", typeof(RevitLinkType), typeof(RevitLinkModel));

    public static DependencyProperty FilePathProperty =
        DependencyProperty.Register("FilePath", typeof(string), typeof(RevitLinkModel));

    public static DependencyProperty OptionSetProperty =
        DependencyProperty.Register("OptionSet", typeof(OptSet), typeof(RevitLinkModel));

    public static DependencyProperty StatusProperty =
        DependencyProperty.Register("Status", typeof(LinkedFileStatus), typeof(RevitLinkModel));

    public static DependencyProperty LinkNameProperty =
        DependencyProperty.Register("LinkName", typeof(string), typeof(RevitLinkModel));

    public static DependencyProperty IsExternalFileReferenceProperty =
        DependencyProperty.Register("IsExternalFileReference", typeof(bool), typeof(RevitLinkModel));

    public static DependencyProperty ViewGroupsProperty =
        DependencyProperty.Register("ViewGroups", typeof(ObservableCollection<ViewGroup>), typeof(RevitLinkModel));

    public static DependencyProperty IsEnabledProperty =
        DependencyProperty.Register("IsEnabled", typeof(bool), typeof(RevitLinkModel));

    public static DependencyProperty IsSelectedProperty =
        DependencyProperty.Register("IsSelected", typeof(bool), typeof(RevitLinkModel));

    public static DependencyProperty IsCheckedProperty =
        DependencyProperty.Register("IsChecked", typeof(bool), typeof(RevitLinkModel));

    public static DependencyProperty IsExpandedProperty =
        DependencyProperty.Register("IsExpanded", typeof(bool), typeof(RevitLinkModel));

    public static DependencyProperty LinkTypeProperty =
        DependencyProperty.Register("LinkType", typeof(string), typeof(RevitLinkModel));

    public static DependencyProperty CloudModelVisibilityProperty =
        DependencyProperty.Register("CloudModelVisibility", typeof(Visibility), typeof(RevitLinkModel));

    public static DependencyProperty IsCloudModelLinkProperty =
        DependencyProperty.Register("IsCloudModelLink", typeof(bool), typeof(RevitLinkModel));


    public RevitLinkType RevitLinkType
    {
        get { return (RevitLinkType)GetValue(RevitLinkTypeProperty); }
        set { SetValue(RevitLinkTypeProperty, value); }
    }

    public string FilePath
    {
        get { return Conversions.ToString(GetValue(FilePathProperty)); }
        set { SetValue(FilePathProperty, value); }
    }

    public OptSet OptionSet
    {
        get { return (OptSet)GetValue(OptionSetProperty); }
        set { SetValue(OptionSetProperty, value); }
    }

    public LinkedFileStatus Status
    {
        // The enum is read back through an integer conversion and then cast, since the stored
        // value is a boxed LinkedFileStatus.
        get { return (LinkedFileStatus)Conversions.ToInteger(GetValue(StatusProperty)); }
        set { SetValue(StatusProperty, value); }
    }

    public string LinkName
    {
        get { return Conversions.ToString(GetValue(LinkNameProperty)); }
        set { SetValue(LinkNameProperty, value); }
    }

    public bool IsExternalFileReference
    {
        get { return Conversions.ToBoolean(GetValue(IsExternalFileReferenceProperty)); }
        set { SetValue(IsExternalFileReferenceProperty, value); }
    }

    public ObservableCollection<ViewGroup> ViewGroups
    {
        get { return (ObservableCollection<ViewGroup>)GetValue(ViewGroupsProperty); }
        set { SetValue(ViewGroupsProperty, value); }
    }

    public bool IsEnabled
    {
        get { return Conversions.ToBoolean(GetValue(IsEnabledProperty)); }
        set { SetValue(IsEnabledProperty, value); }
    }

    public bool IsSelected
    {
        get { return Conversions.ToBoolean(GetValue(IsSelectedProperty)); }
        set { SetValue(IsSelectedProperty, value); }
    }

    public bool IsChecked
    {
        get { return Conversions.ToBoolean(GetValue(IsCheckedProperty)); }
        set { SetValue(IsCheckedProperty, value); }
    }

    public bool IsExpanded
    {
        get { return Conversions.ToBoolean(GetValue(IsExpandedProperty)); }
        set { SetValue(IsExpandedProperty, value); }
    }

    public string LinkType
    {
        get { return Conversions.ToString(GetValue(LinkTypeProperty)); }
        set { SetValue(LinkTypeProperty, value); }
    }

    public Visibility CloudModelVisibility
    {
        // Visibility is read back through a byte conversion and cast; the constructor never sets
        // it, so it keeps the registered default.
        get { return (Visibility)Conversions.ToByte(GetValue(CloudModelVisibilityProperty)); }
        set { SetValue(CloudModelVisibilityProperty, value); }
    }

    public bool IsCloudModelLink
    {
        get { return Conversions.ToBoolean(GetValue(IsCloudModelLinkProperty)); }
        set { SetValue(IsCloudModelLinkProperty, value); }
    }

    /// <summary>
    /// The document is used only in the cloud branch, to collect link instances; the link type must
    /// not be null, since its members are read without a check.
    /// </summary>
    public RevitLinkModel(RevitLinkType _rlt, OptSet _ost, Document doc)
    {
        IsEnabled = true;
        RevitLinkType = _rlt;
        OptionSet = _ost;

        // For an external file reference, the model path is turned into the path a user would see,
        // and the status comes from that same reference.
        if (_rlt.IsExternalFileReference())
        {
            FilePath = ModelPathUtils.ConvertModelPathToUserVisiblePath(_rlt.GetExternalFileReference().GetPath());
            Status = _rlt.GetExternalFileReference().GetLinkedFileStatus();
            LinkName = _rlt.Name;
            IsExternalFileReference = true;
        }
        else
        {
            // Otherwise the branch depends on whether the document owning the link type is stored
            // in the cloud; both sub-branches take the path from the link's external resource
            // reference as its in-session path.
            if (_rlt.Document.IsModelInCloud)
            {
                var extRef = _rlt.GetExternalResourceReference(ExternalResourceTypes.BuiltInExternalResourceTypes.RevitLink);
                FilePath = extRef.InSessionPath;
                LinkName = _rlt.Name;
                Status = _rlt.GetLinkedFileStatus();
                var collector = new FilteredElementCollector(doc);
                var linkInstances = collector.OfClass(typeof(RevitLinkInstance)).ToList();
                try
                {
                    // Takes the first link instance whose name contains the type's name; if none
                    // matches, First throws, and any failure in this block, including reading the
                    // linked document, lands in the catch below.
                    var rli = linkInstances.Select(r => (RevitLinkInstance)r).Where(r => r.Name.Contains(_rlt.Name)).First();
                    var linkedDoc = rli.GetLinkDocument();
                    var isCloudModel = linkedDoc.IsModelInCloud;
                    if (isCloudModel)
                        IsCloudModelLink = true;
                }
                catch (Exception ex)
                {
                    // A failed lookup leaves the link marked as not a cloud model and logs a
                    // warning instead of stopping construction.
                    IsCloudModelLink = false;
                    Logger.LogWarning(ex);
                }

                IsExternalFileReference = false;
            }
            else
            {
                // Status and IsCloudModelLink are not set on this path, so they keep their
                // registered defaults.
                var extRef = _rlt.GetExternalResourceReference(ExternalResourceTypes.BuiltInExternalResourceTypes.RevitLink);
                FilePath = extRef.InSessionPath;
                LinkName = _rlt.Name;
                IsExternalFileReference = false;
            }
        }

        // ViewGroups is created empty after every branch, so callers can add to it without a null
        // check.
        ViewGroups = new ObservableCollection<ViewGroup>();
    }
}
