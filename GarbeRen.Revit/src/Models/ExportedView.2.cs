/*
 * Bindable record of one view chosen for export: the target drawing file name and path, the source
 * Revit file path, and the view's id, name, type, scale and parameters. IsEnabled and IsChecked
 * flags back a check list. A record can be built empty, or from an XML element by asking
 * ExportedViewFactory for a data object whose view fields and parameters are copied in. Clone
 * copies the record so it can be edited apart from its source, though the parameter items stay
 * shared.
 */
using Autodesk.Revit.DB;
using GarbeRen.Common;
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Xml.Linq;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Models
{
    public class ExportedView : DependencyObject
    {
        public static readonly DependencyProperty DrawingFileNameProperty = DependencyProperty.Register("FileName", typeof(string), typeof(ExportedView));
        public static readonly DependencyProperty DrawingFilePathProperty = DependencyProperty.Register("DrawingFilePath", typeof(string), typeof(ExportedView));
        public static readonly DependencyProperty RevitFilePathProperty = DependencyProperty.Register("RevitFilePath", typeof(string), typeof(ExportedView));
        public static readonly DependencyProperty ViewIdProperty = DependencyProperty.Register("ViewId", typeof(long), typeof(ExportedView));
        public static readonly DependencyProperty ViewNameProperty = DependencyProperty.Register("ViewName", typeof(string), typeof(ExportedView));
        public static readonly DependencyProperty ViewTypeProperty = DependencyProperty.Register("ViewType", typeof(ViewType), typeof(ExportedView));
        public static readonly DependencyProperty ViewScaleProperty = DependencyProperty.Register("ViewScale", typeof(int), typeof(ExportedView));
        public static readonly DependencyProperty IsEnabledProperty = DependencyProperty.Register("IsEnabled", typeof(bool), typeof(ExportedView));
        public static readonly DependencyProperty IsCheckedProperty = DependencyProperty.Register("IsChecked", typeof(bool), typeof(ExportedView));
        public static readonly DependencyProperty ParametersProperty = DependencyProperty.Register("Parameters", typeof(ObservableCollection<ExportedViewParameter>), typeof(ExportedView));

        public string DrawingFileName
        {
            get
            {
                return Conversions.ToString(GetValue(DrawingFileNameProperty));
            }
            set
            {
                SetValue(DrawingFileNameProperty, value);
            }
        }

        public string DrawingFilePath
        {
            get
            {
                return Conversions.ToString(GetValue(DrawingFilePathProperty));
            }
            set
            {
                SetValue(DrawingFilePathProperty, value);
            }
        }

        public string RevitFilePath
        {
            get
            {
                return Conversions.ToString(GetValue(RevitFilePathProperty));
            }
            set
            {
                SetValue(RevitFilePathProperty, value);
            }
        }

        public long ViewId
        {
            get
            {
                return Conversions.ToLong(GetValue(ViewIdProperty));
            }
            set
            {
                SetValue(ViewIdProperty, value);
            }
        }

        public string ViewName
        {
            get
            {
                return Conversions.ToString(GetValue(ViewNameProperty));
            }
            set
            {
                SetValue(ViewNameProperty, value);
            }
        }

        public ViewType ViewType
        {
            get
            {
                // The enum is stored boxed and read back through an integer, so an unset value
                // reads as the ViewType whose numeric value is 0.
                return (ViewType)Conversions.ToInteger(GetValue(ViewTypeProperty));
            }
            set
            {
                SetValue(ViewTypeProperty, value);
            }
        }

        public int ViewScale
        {
            get
            {
                return Conversions.ToInteger(GetValue(ViewScaleProperty));
            }
            set
            {
                SetValue(ViewScaleProperty, value);
            }
        }

        public bool IsEnabled
        {
            get
            {
                return Conversions.ToBoolean(GetValue(IsEnabledProperty));
            }
            set
            {
                SetValue(IsEnabledProperty, value);
            }
        }

        public bool IsChecked
        {
            get
            {
                return Conversions.ToBoolean(GetValue(IsCheckedProperty));
            }
            set
            {
                SetValue(IsCheckedProperty, value);
            }
        }

        public ObservableCollection<ExportedViewParameter> Parameters
        {
            get
            {
                return (ObservableCollection<ExportedViewParameter>)GetValue(ParametersProperty);
            }
            set
            {
                SetValue(ParametersProperty, value);
            }
        }

        /// <summary>
        /// Copies into a fresh instance, which starts enabled and unchecked. IsChecked is never
        /// carried over. IsEnabled is copied only when GetEnabled is true; otherwise the copy is
        /// enabled whatever the source says.
        /// </summary>
        public ExportedView Clone(bool GetEnabled = false)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "ExportedView", nameof(Clone)));
            ExportedView exportedView = new();
            if (GetEnabled)
                exportedView.IsEnabled = this.IsEnabled;
            // The collection is new, so adding or removing items on the copy leaves the source
            // alone. The ExportedViewParameter objects inside are the same instances, so editing
            // one changes both views. Parameters must be non-null here.
            exportedView.Parameters = new ObservableCollection<ExportedViewParameter>(this.Parameters.ToList());
            exportedView.DrawingFileName = this.DrawingFileName;
            exportedView.DrawingFilePath = this.DrawingFilePath;
            exportedView.RevitFilePath = this.RevitFilePath;
            exportedView.ViewId = this.ViewId;
            exportedView.ViewName = this.ViewName;
            exportedView.ViewType = this.ViewType;
            exportedView.ViewScale = this.ViewScale;
            return exportedView;
        }

        /// <summary>
        /// The three paths start as empty strings rather than null, the parameter list starts
        /// empty, and the view is enabled. ViewId, ViewScale and ViewType keep their zero defaults.
        /// </summary>
        public ExportedView()
        {
            this.IsEnabled = true;
            this.Parameters = new ObservableCollection<ExportedViewParameter>();
            this.DrawingFileName = "";
            this.DrawingFilePath = "";
            this.RevitFilePath = "";
        }

        public ExportedView(XElement xelem)
        {
            // Defaults are set before the parse, so a failure below still leaves an enabled view
            // with empty paths and an empty parameter list.
            this.IsEnabled = true;
            this.Parameters = new ObservableCollection<ExportedViewParameter>();
            this.DrawingFileName = "";
            this.DrawingFilePath = "";
            this.RevitFilePath = "";
            try
            {
                var daoFactory = ExportedViewFactory.Create();
                var dto = daoFactory.GetExportedView(xelem);
                this.ViewId = dto.ViewId;
                this.ViewName = dto.ViewName;
                this.ViewType = dto.ViewType;
                // ViewScale is converted through the Visual Basic runtime. A value it cannot turn
                // into an integer throws into the catch below, and Parameters then stays the empty
                // list.
                this.ViewScale = Conversions.ToInteger(dto.ViewScale);
                // The data object's parameter collection is used as is, not copied.
                this.Parameters = dto.Parameters;
            }
            catch (Exception ex)
            {
                // A failure is recorded in the Visual Basic error state, reported through the
                // logger's error dialog and a warning, then cleared. It is not rethrown, so the
                // caller still gets an object whose view fields may hold defaults.
                ProjectData.SetProjectError(ex);
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("creating exported view");
                Logger.LogWarning(ex);
                ProjectData.ClearProjectError();
            }
        }
    }
}
