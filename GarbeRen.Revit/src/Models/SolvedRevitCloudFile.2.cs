/*
 * Represents a solved cloud-hosted Revit model, identified by a project guid and a model guid and
 * named by a path-like string. It can be built from an APSRevitCloudModel, whose setter copies the
 * name and guids into this object's own properties, or from the three strings directly. Setting
 * Name through its property also derives NameOnly from the last segment of the path.
 */
using GarbeRen.Revit.AutoDesk_Platform_Services.Models;
using System;
using System.Windows;

namespace GarbeRen.Revit.Models
{
    public class SolvedRevitCloudFile : SolvedRevitFile
    {
        public static DependencyProperty APSRevitCloudModelProperty = DependencyProperty.Register("APSRevitCloudModel", typeof(APSRevitCloudModel), typeof(SolvedRevitCloudFile));

        public static DependencyProperty NameOnlyProperty = DependencyProperty.Register("NameOnly", typeof(string), typeof(SolvedRevitCloudFile));

        /// <summary>
        /// Registered against this class, so it is a separate property from the private Name
        /// property in SolvedRevitFile; the override below reads and writes this one.
        /// </summary>
        public static DependencyProperty NameProperty = DependencyProperty.Register("Name", typeof(string), typeof(SolvedRevitCloudFile));

        public static DependencyProperty ModelGuidProperty = DependencyProperty.Register("ModelGuid", typeof(string), typeof(SolvedRevitCloudFile));

        public static DependencyProperty ProjectGuidProperty = DependencyProperty.Register("ProjectGuid", typeof(string), typeof(SolvedRevitCloudFile));

        public APSRevitCloudModel APSRevitCloudModel
        {
            get
            {
                return (APSRevitCloudModel)GetValue(APSRevitCloudModelProperty);
            }
            set
            {
                SetValue(APSRevitCloudModelProperty, value);

                // Writing NameProperty with SetValue skips the Name setter, so along this path
                // NameOnly keeps whatever value it held before.
                SetValue(NameProperty, value.Name);
                SetValue(ModelGuidProperty, value.ModelGuid);
                SetValue(ProjectGuidProperty, value.ProjectGuid);
            }
        }

        public string NameOnly
        {
            get
            {
                return (string)GetValue(NameOnlyProperty);
            }
            set
            {
                SetValue(NameOnlyProperty, value);
            }
        }

        public override string Name
        {
            get
            {
                return (string)GetValue(NameProperty);
            }
            set
            {
                SetValue(NameProperty, value);

                // Example: "Folder/Sub/Tower.rvt" splits into three parts and NameOnly becomes
                // "Tower.rvt"; a name with no slash is used whole.
                string[] parts = value.Split('/');

                NameOnly = parts[parts.Length - 1];
            }
        }

        public string ModelGuid
        {
            get
            {
                return (string)GetValue(ModelGuidProperty);
            }
            set
            {
                SetValue(ModelGuidProperty, value);
            }
        }

        public string ProjectGuid
        {
            get
            {
                return (string)GetValue(ProjectGuidProperty);
            }
            set
            {
                SetValue(ProjectGuidProperty, value);
            }
        }


        public SolvedRevitCloudFile(APSRevitCloudModel _fi)
        {
            // The base constructor has already set IsExpanded, IsEnabled and an empty ViewGroups,
            // and these lines set the same values again.
            IsExpanded = true;
            IsEnabled = true;
            APSRevitCloudModel = _fi;
            ViewGroups = [];
        }

        public SolvedRevitCloudFile(string _projectId, string _modelId, string _name)
        {
            IsExpanded = true;
            IsEnabled = true;
            ProjectGuid = _projectId;
            ModelGuid = _modelId;
            Name = _name;
            ViewGroups = [];
        }
    }
}
