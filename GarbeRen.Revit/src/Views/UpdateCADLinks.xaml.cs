using System.Collections.ObjectModel;
using System.Windows;
using Autodesk.Revit.DB;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit.Views
{
    /// <summary>
    /// The CAD links of the model with the paths they load from, as the UpdateCADLinkPaths command
    /// shows them. The command runs read-only, so the window only lists; the links are repathed in
    /// the Link Manager.
    /// </summary>
    public partial class UpdateCADLinks : Window
    {
        public static readonly DependencyProperty CADLinksProperty = DependencyProperty.Register(nameof(CADLinks), typeof(ObservableCollection<CADLinkModel>), typeof(UpdateCADLinks));
        public ObservableCollection<CADLinkModel> CADLinks
        {
            get => (ObservableCollection<CADLinkModel>)GetValue(CADLinksProperty);
            set => SetValue(CADLinksProperty, value);
        }

        /// <summary>The settings file of the model, set by the command before the window opens.</summary>
        public string lspecFile { get; set; }

        public UpdateCADLinks(Document doc)
        {
            Logger.LogDebug($"{nameof(UpdateCADLinks)}.{nameof(UpdateCADLinks)}");
            InitializeComponent();
            CADLinks = new ObservableCollection<CADLinkModel>(ProjectTools.GetCADLinks(doc));
            DataContext = this;
        }

        private void Close_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }
    }
}
