using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Autodesk.Revit.DB;
using GarbeRen.Revit.ViewModels;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic;

namespace GarbeRen.Revit.Views;

[DesignerGenerated]
public class DetailSettings : Window, System.Windows.Markup.IComponentConnector
{

    [DebuggerBrowsable(DebuggerBrowsableState.Never)]
    [AccessedThroughProperty("tabs")]
    private TabControl _tabs;

    private bool _contentLoaded;

    private void Window_Closed(object sender, EventArgs e)
    {
        DataContext = null;
    }

    private void TextBox_PreviewTextInput(object sender, TextCompositionEventArgs e)
    {
        var vm = DataContext as DetailSettingsViewModel;
        if (vm == null) return;
        if (vm.X.doc.DisplayUnitSystem == DisplayUnit.IMPERIAL)
            e.Handled = !int.TryParse(e.Text, out _);
    }
    public DetailSettings(Document doc)
    {
        this.InitializeComponent();

        this.DataContext = new DetailSettingsViewModel(doc, this);

    }

    internal virtual TabControl tabs
    {
        get { return _tabs; }

        [MethodImpl(MethodImplOptions.Synchronized)]
        set { _tabs = value; }
    }

    [DebuggerNonUserCode]
    [GeneratedCode("PresentationBuildTasks", "10.0.7.0")]
    public void InitializeComponent()
    {
        if (_contentLoaded)
        {
            return;
        }
        _contentLoaded = true;
        Uri resourceLocator = new Uri("/GarbeRen.Revit;V27.1.0.0;component/views/detailsettings.xaml", UriKind.Relative);
        System.Windows.Application.LoadComponent(this, resourceLocator);
    }

    [DebuggerNonUserCode]
    [GeneratedCode("PresentationBuildTasks", "10.0.7.0")]
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void Connect(int connectionId, object target)
    {
        switch (connectionId)
        {
            case 1:
                ((DetailSettings)target).Closed += new EventHandler(Window_Closed);
                break;
            case 2:
                tabs = (TabControl)target;
                break;
            case 3:
                ((TextBox)target).PreviewTextInput += new TextCompositionEventHandler(TextBox_PreviewTextInput);
                break;
            case 4:
                ((TextBox)target).PreviewTextInput += new TextCompositionEventHandler(TextBox_PreviewTextInput);
                break;
            case 5:
                ((TextBox)target).PreviewTextInput += new TextCompositionEventHandler(TextBox_PreviewTextInput);
                break;
            case 6:
                ((TextBox)target).PreviewTextInput += new TextCompositionEventHandler(TextBox_PreviewTextInput);
                break;
            case 7:
                ((TextBox)target).PreviewTextInput += new TextCompositionEventHandler(TextBox_PreviewTextInput);
                break;
            case 8:
                ((TextBox)target).PreviewTextInput += new TextCompositionEventHandler(TextBox_PreviewTextInput);
                break;
            default:
                _contentLoaded = true;
                break;
        }
    }
}
