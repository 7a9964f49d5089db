/*
 * Describes one Revit view as an entry in an export list, all as WPF dependency properties. It
 * holds the view's id, name, type and scale, the drawing and model file paths, check and enable
 * flags, and a collection of parameter values. An entry is built empty, built from an XML element
 * through the data access object from ExportedViewFactory, or copied from another entry with
 * Clone. ExportedViewGroup collects these entries by view type and only changes IsChecked on
 * enabled ones.
 */
using Autodesk.Revit.DB;
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Xml.Linq;

namespace GarbeRen.Revit.Models;

public class ExportedView : DependencyObject
{
    public static DependencyProperty DrawingFileNameProperty = DependencyProperty.Register("FileName", typeof(string), typeof(ExportedView));
    public string DrawingFileName
    {
        get { return (string)GetValue(DrawingFileNameProperty); }
        set { SetValue(DrawingFileNameProperty, value); }
    }
    public static DependencyProperty DrawingFilePathProperty = DependencyProperty.Register(nameof(DrawingFilePath), typeof(string), typeof(ExportedView));
    public string DrawingFilePath
    {
        get { return (string)GetValue(DrawingFilePathProperty); }
        set { SetValue(DrawingFilePathProperty, value); }
    }
    public static DependencyProperty RevitFilePathProperty = DependencyProperty.Register(nameof(RevitFilePath), typeof(string), typeof(ExportedView));
    public string RevitFilePath
    {
        get { return (string)GetValue(RevitFilePathProperty); }
        set { SetValue(RevitFilePathProperty, value); }
    }
    public static DependencyProperty ViewIdProperty = DependencyProperty.Register(nameof(ViewId), typeof(long), typeof(ExportedView));
    public long ViewId
    {
        get { return (long)GetValue(ViewIdProperty); }
        set { SetValue(ViewIdProperty, value); }
    }
    public static DependencyProperty ViewNameProperty = DependencyProperty.Register(nameof(ViewName), typeof(string), typeof(ExportedView));
    public string ViewName
    {
        get { return (string)GetValue(ViewNameProperty); }
        set { SetValue(ViewNameProperty, value); }
    }
    public static DependencyProperty ViewTypeProperty = DependencyProperty.Register(nameof(ViewType), typeof(ViewType), typeof(ExportedView));
    public ViewType ViewType
    {
        get { return (ViewType)GetValue(ViewTypeProperty); }
        set { SetValue(ViewTypeProperty, value); }
    }
    public static DependencyProperty ViewScaleProperty = DependencyProperty.Register(nameof(ViewScale), typeof(int), typeof(ExportedView));
    public int ViewScale
    {
        get { return (int)GetValue(ViewScaleProperty); }
        set { SetValue(ViewScaleProperty, value); }
    }
    public static DependencyProperty IsEnabledProperty = DependencyProperty.Register(nameof(IsEnabled), typeof(bool), typeof(ExportedView));
    public bool IsEnabled
    {
        get { return (bool)GetValue(IsEnabledProperty); }
        set { SetValue(IsEnabledProperty, value); }
    }
    public static DependencyProperty IsCheckedProperty = DependencyProperty.Register(nameof(IsChecked), typeof(bool), typeof(ExportedView));
    public bool IsChecked
    {
        get { return (bool)GetValue(IsCheckedProperty); }
        set { SetValue(IsCheckedProperty, value); }
    }

    public static DependencyProperty ParametersProperty = DependencyProperty.Register(nameof(Parameters), typeof(ObservableCollection<ExportedViewParameter>), typeof(ExportedView));
    public ObservableCollection<ExportedViewParameter> Parameters
    {
        get { return (ObservableCollection<ExportedViewParameter>)GetValue(ParametersProperty); }
        set { SetValue(ParametersProperty, value); }
    }
    /// <summary>
    /// Copies the view data and paths into a new entry. IsChecked is not copied, so the copy starts
    /// unchecked. IsEnabled is copied only when GetEnabled is true; otherwise it keeps the
    /// constructor's default of true.
    /// </summary>
    public ExportedView Clone(Boolean GetEnabled = false)
    {
        Logger.LogDebug($"{nameof(ExportedView)}.{nameof(Clone)}");
        ExportedView S = new ExportedView();
        if (GetEnabled) S.IsEnabled = this.IsEnabled;
        // Builds a new collection, so adding or removing parameters on the copy leaves this
        // entry's list unchanged. The ExportedViewParameter objects themselves are shared between
        // both entries.
        S.Parameters = new ObservableCollection<ExportedViewParameter>(Parameters.ToList<ExportedViewParameter>());
        S.DrawingFileName = this.DrawingFileName;
        S.DrawingFilePath = this.DrawingFilePath;
        S.RevitFilePath = this.RevitFilePath;
        S.ViewId = this.ViewId;
        S.ViewName = this.ViewName;
        S.ViewType = this.ViewType;
        S.ViewScale = this.ViewScale;
        return S;
    }

    /// <summary>
    /// Sets the collection and the path strings to empty values rather than null, so bindings and
    /// Clone can use them at once. IsChecked starts false.
    /// </summary>
    public ExportedView()
    {
        this.IsEnabled = true;
        this.Parameters = new ObservableCollection<ExportedViewParameter>();
        this.DrawingFileName = "";
        this.DrawingFilePath = "";
        this.RevitFilePath = "";
    }
    /// <summary>
    /// Applies the same defaults first, so the entry stays usable even when reading the XML fails
    /// partway.
    /// </summary>
    public ExportedView(XElement xelem)
    {
        this.IsEnabled = true;
        this.Parameters = new ObservableCollection<ExportedViewParameter>();
        this.DrawingFileName = "";
        this.DrawingFilePath = "";
        this.RevitFilePath = "";
        try
        {
            // The data access object parses the XML element into a data transfer object, which is
            // then copied field by field.
            ExportedViewDao exportedViewDao = ExportedViewFactory.Create();
            ExportedViewDto exportedViewDto = exportedViewDao.GetExportedView(xelem);
            this.ViewId = exportedViewDto.ViewId;
            this.ViewName = exportedViewDto.ViewName;
            this.ViewType = exportedViewDto.ViewType;
            // Convert.ToInt32 turns the scale from the data transfer object into an int, whatever
            // type it has there.
            this.ViewScale = Convert.ToInt32(exportedViewDto.ViewScale);
            // Parameters is assigned last, so if any earlier step throws, the entry keeps its
            // empty parameter collection.
            this.Parameters = exportedViewDto.Parameters;
        }
        catch (Exception ex)
        {
            // On failure the exception is not rethrown: an error dialog is shown and a warning is
            // logged. The object is still created, with whatever fields were set before the
            // failing step.
            Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("creating exported view");
            Logger.LogWarning(ex);
        }
    }
}
