/*
 * Lets the user pick a folder, shows its subfolders and .dyn files as a tree, and runs the
 * selected file through a Revit external event. The window is its own DataContext, so the XAML
 * binds to SelFolder, WaitingForRevit and ExecuteScriptCommand here. Choosing a folder replaces
 * the root model and walks the disk to fill it. Executing passes this window and an Execute
 * request to m_Handler and raises m_ExEvent, which the code that opens the window must assign.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using GarbeRen.Revit.Helpers;
using GarbeRen.Common.Models;
using System.IO;
using Autodesk.Revit.UI;

namespace GarbeRen.Revit.Views
{
    /// <summary>
    /// Interaction logic for Dynomite.xaml
    /// </summary>
    public partial class Dynomite : Window
    {
        /// <summary>
        /// Assigned from outside the window. The handler reads vDynomite and request when Revit
        /// later runs the event.
        /// </summary>
        public DynomiteHandler m_Handler;

        public ExternalEvent m_ExEvent;

        public static readonly DependencyProperty WaitingForRevitProperty =
            DependencyProperty.Register
            ("WaitingForRevit", typeof(bool), typeof(Dynomite));

        public bool WaitingForRevit
        {
            get { return (bool)GetValue(WaitingForRevitProperty); }
            set { SetValue(WaitingForRevitProperty, value); }
        }

        public static readonly DependencyProperty SelFolderProperty =
            DependencyProperty.Register
            ("SelFolder", typeof(FolderModel), typeof(Dynomite));

        public FolderModel SelFolder
        {
            get { return (FolderModel)GetValue(SelFolderProperty); }
            set { SetValue(SelFolderProperty, value); }
        }

        /// <summary>
        /// A new root folder model is created and filled only on OK. A cancelled dialog leaves the
        /// tree as it is.
        /// </summary>
        private void SelFolder_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(Dynomite)}.{nameof(SelFolder_Click)}");
            var fbd = new System.Windows.Forms.FolderBrowserDialog();

            var result = fbd.ShowDialog();
            if (result == System.Windows.Forms.DialogResult.OK)
            {
                // The root takes the last path segment as its name, so picking C:\Scripts\Walls
                // shows a root called Walls.
                System.IO.DirectoryInfo di = new DirectoryInfo(fbd.SelectedPath);
                SelFolder = new FolderModel(di.Name);
                SelFolder.DirInfo = new DirectoryInfo(fbd.SelectedPath);
                RefreshAll();
            }
        }

        public void RefreshAll()
        {
            Logger.LogDebug($"{nameof(Dynomite)}.{nameof(RefreshAll)}");
            // A property cannot be passed by ref, so the walk fills a local copy that is then
            // written back.
            var selectedFolder = SelFolder;
            GetRecursiveFiles(ref selectedFolder);
            SelFolder = selectedFolder;
        }

        /// <summary>
        /// Walks depth first: each subfolder is added and fully filled before the next one, and a
        /// folder's .dyn files are added after all its subfolders.
        /// </summary>
        private void GetRecursiveFiles(ref FolderModel fld)
        {
            DirectoryInfo[] dirs = fld.DirInfo.GetDirectories();
            for (int j = 0; j < dirs.Length; j++)
            {
                System.IO.DirectoryInfo dirInfo = dirs[j];
                FolderModel subfld = new FolderModel(dirInfo.Name);
                subfld.DirInfo = dirInfo;
                fld.Folders.Add(subfld);
                GetRecursiveFiles(ref subfld);
            }
            FileInfo[] files = fld.DirInfo.GetFiles("*.dyn");
            for (int j = 0; j < files.Length; j++)
            {
                System.IO.FileInfo fileInfo = files[j];
                var fl = new FileModel();
                fl.FileInfo = fileInfo;
                fl.Name = fileInfo.Name;
                fld.Files.Add(fl);
            }
        }


        public ICommand ExecuteScriptCommand
        {
            get
            {
                return new RelayCommand(ExecuteScriptCommand_Execute, ExecuteScriptCommand_CanExecute);
            }
        }

        private bool ExecuteScriptCommand_CanExecute(object obj)
        {
            // Only a file node enables the command; a folder node or an empty selection disables
            // it.
            var vvv = tvScripts.SelectedItem;
            if (vvv is FileModel)
                return true;

            return false;
        }

        private void ExecuteScriptCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(Dynomite)}.{nameof(ExecuteScriptCommand_Execute)}");
            // The handler fields are set before Raise because Revit calls the handler later, in
            // its own API context, and reads them then.
            WaitingForRevit = true;
            m_Handler.vDynomite = this;
            m_Handler.request = DynomiteRequest.Execute;
            m_ExEvent.Raise();
        }

        public Dynomite()
        {
            InitializeComponent();
            // An empty root keeps SelFolder non-null for the bindings until a folder is picked.
            SelFolder = new FolderModel();
            DataContext = this;
        }
    }
}
