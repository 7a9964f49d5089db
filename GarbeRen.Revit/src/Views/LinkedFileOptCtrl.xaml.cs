/*
 * A WPF control that lets the user pick a replacement for a file linked into a Revit document and
 * record the choice on a LinkedFileOptCond, which each command receives as its parameter. The
 * commands read lspecFile, revitLinkedFilePath, RevitLinks and _doc from the enclosing
 * EditLinkedFileOpt window each time they run, so the control must be hosted in that window. The
 * intended order is SelectNewFileCommand first, which sets NewLinkedFileName and fills the
 * condition's paths. UnloadAndLoadNewFileLinkCommand then reloads every matching Revit link from
 * that file and saves the document. RuleBuilderCommand separately edits the condition's rule
 * string in a modal dialog.
 */
using System;
using System.Collections.ObjectModel;
using System.Drawing.Design;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using Microsoft.VisualBasic.CompilerServices;
using WinForms = System.Windows.Forms;
using GarbeRen.Revit.Models;


namespace GarbeRen.Revit.Views
{
    /// <summary>
    /// LinkedFileOptCtrl.xaml 的互動邏輯
    /// </summary>
    public partial class LinkedFileOptCtrl : System.Windows.Controls.UserControl
    {
        /// <summary>
        /// Copied from the host window before a file dialog opens; its folder becomes the dialog's
        /// starting directory. RuleBuilderCommand_Execute uses its own local of the same name
        /// instead.
        /// </summary>
        public string lspecFile;

        /// <summary>
        /// Path of the link being replaced, copied from the host window. It must equal a
        /// RevitLinkModel.FilePath character for character for that link to be reloaded.
        /// </summary>
        public string revitLinkedFilePath;
        /// <summary>
        /// A plain field, replaced by a new collection after a reload. Neither the host window's
        /// collection nor the RevitLinkList property is updated from it.
        /// </summary>
        public ObservableCollection<RevitLinkModel> RevitLinks;
        public Document doc;
        /// <summary>
        /// Each of these properties is registered with a null default and no change callback, so
        /// setting one only feeds the XAML bindings.
        /// </summary>
        public static readonly System.Windows.DependencyProperty LinkedFileProperty = System.Windows.DependencyProperty.Register("LinkedFile", typeof(ObservableCollection<DirectoryInfo>), typeof(LinkedFileOptCtrl), new System.Windows.PropertyMetadata(null, null));
        public static readonly System.Windows.DependencyProperty LinkedFileNameProperty = System.Windows.DependencyProperty.Register("LinkedFileName", typeof(string), typeof(LinkedFileOptCtrl), new System.Windows.PropertyMetadata(null, null));
        public static readonly System.Windows.DependencyProperty CurrentLinkedFileNameProperty = System.Windows.DependencyProperty.Register("CurrentLinkedFileName", typeof(string), typeof(LinkedFileOptCtrl), new System.Windows.PropertyMetadata(null, null));
        public static readonly System.Windows.DependencyProperty NewLinkedFileNameProperty = System.Windows.DependencyProperty.Register("NewLinkedFileName", typeof(string), typeof(LinkedFileOptCtrl), new System.Windows.PropertyMetadata(null, null));
        public static readonly System.Windows.DependencyProperty RevitLinkListProperty = System.Windows.DependencyProperty.Register("RevitLinkList", typeof(ObservableCollection<RevitLinkModel>), typeof(LinkedFileOptCtrl), new System.Windows.PropertyMetadata(null, null));
        /// <summary>
        /// Each read of the property builds a new RelayCommand. The binding's parameter must be a
        /// LinkedFileOptCond, because the cast in the lambda throws for any other type.
        /// </summary>
        public ICommand RuleBuilderCommand
        {
            get
            {
                return new Helpers.RelayCommand((a) => RuleBuilderCommand_Execute((LinkedFileOptCond)a), RuleBuilderCommand_CanExecute);
            }
        }

        /// <summary>
        /// Always enabled; the same holds for every CanExecute in this control.
        /// </summary>
        private bool RuleBuilderCommand_CanExecute(object obj)
        {
            return true;
        }

        public ObservableCollection<DirectoryInfo> LinkedFile
        {
            get
            {
                return (ObservableCollection<DirectoryInfo>)GetValue(LinkedFileProperty);
            }

            set
            {
                SetValue(LinkedFileProperty, value);
            }
        }

        public string LinkedFileName
        {
            get
            {
                return (string)GetValue(LinkedFileNameProperty);
            }

            set
            {
                SetValue(LinkedFileNameProperty, value);
            }
        }

        public string CurrentLinkedFileName
        {
            get
            {
                return (string)GetValue(CurrentLinkedFileNameProperty);
            }

            set
            {
                SetValue(CurrentLinkedFileNameProperty, value);
            }
        }

        public string NewLinkedFileName
        {
            get
            {
                return (string)GetValue(NewLinkedFileNameProperty);
            }

            set
            {
                SetValue(NewLinkedFileNameProperty, value);
            }
        }



        public ObservableCollection<RevitLinkModel> RevitLinkList
        {
            get
            {
                return (ObservableCollection<RevitLinkModel>)GetValue(RevitLinkListProperty);
            }

            set
            {
                SetValue(RevitLinkListProperty, value);
            }
        }



        /// <summary>
        /// Opens the rule editor on the condition's current rule. cond.Rule is overwritten only
        /// when the dialog returns true, so cancelling or closing the dialog keeps the old rule.
        /// </summary>
        private void RuleBuilderCommand_Execute(LinkedFileOptCond cond)
        {
            Logger.LogDebug($"{nameof(LinkedFileOptCtrl)}.{nameof(RuleBuilderCommand_Execute)}");
            // Stays empty when the control is not inside an EditLinkedFileOpt window, so the
            // RuleBuilder, the OptRule and the option groups all receive an empty lspec path in
            // that case.
            string lspecFile = "";
            // 開啟RuleBuilder
            if (Window.GetWindow(this) is EditLinkedFileOpt)
            {
                lspecFile = (Window.GetWindow(this) as EditLinkedFileOpt).lspecFile;
            }
            var rb = new Common.Views.RuleBuilder(lspecFile);
            rb.Rule = new OptRule(lspecFile, cond.Rule);
            // Option groups are loaded from the same lspec file as the rule, which keeps the
            // editor's choices consistent with the rule being edited.
            rb.OptGroups = GarbeRenXml.GetOptGroups(lspecFile, null, null, true);
            bool? result = rb.ShowDialog();
            // ShowDialog can return null; the coalesce treats null the same as a cancel.
            if (result ?? false)
                cond.Rule = rb.Rule.GetRuleString();
            // Moves focus back to the rule text box after the modal dialog closes.
            tbRule.Focus();
        }



        /// <summary>
        /// Used by XAML; DataContext is left for the caller or the binding to supply.
        /// </summary>
        public LinkedFileOptCtrl() : base()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Builds a condition from stored values. CurrentFilePath stays unset until a file is
        /// selected, and the new condition becomes the DataContext that the commands bind to.
        /// </summary>
        public LinkedFileOptCtrl(string EditNewFilePath, string EditRule)
        {
            InitializeComponent();
            var cond = new LinkedFileOptCond();
            cond.Rule = EditRule;
            cond.NewFilePath = EditNewFilePath;
            DataContext = cond;
        }

        // 取得舊路徑
        private object GetCurrentPath(LinkedFileOptCond cond)
        {
            Logger.LogDebug($"{nameof(LinkedFileOptCtrl)}.{nameof(GetCurrentPath)}");

            cond.CurrentFilePath = revitLinkedFilePath;
            return revitLinkedFilePath;

        }

        // 新增其他樣本檔案路徑
        public ICommand AddLotExcludeFolderCommand
        {
            get
            {
                return new Helpers.RelayCommand((a) => AddLotExcludeFolderCommand_Execute((LinkedFileOptCond)a), AddLotExcludeFolderCommand_CanExecute);
            }
        }

        private bool AddLotExcludeFolderCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// Depends on cond.CurrentFilePath being set, since Contains is called on it directly. The
        /// lspec file is read from the host window to decide where the dialog starts.
        /// </summary>
        private void AddLotExcludeFolderCommand_Execute(LinkedFileOptCond cond)
        {
            Logger.LogDebug($"{nameof(LinkedFileOptCtrl)}.{nameof(AddLotExcludeFolderCommand_Execute)}");

            lspecFile = (Window.GetWindow(this) as EditLinkedFileOpt).lspecFile;

            var fi = new FileInfo(lspecFile);

            var fbd = new WinForms.OpenFileDialog();
            // These are case-sensitive substring tests, checked in order. For example, "Site.RVT"
            // matches none of them and gets the full list of formats, while a path containing
            // ".rvt" anywhere takes the first branch.
            if (cond.CurrentFilePath.Contains(".rvt"))
            {
                fbd.Filter = "Autodesk Revit Project (.rvt)|*.rvt";
            }
            else if (cond.CurrentFilePath.Contains(".ifc"))
            {
                fbd.Filter = "IFC File (.ifc)|*.ifc";
            }
            else if (cond.CurrentFilePath.Contains(".dwg"))
            {
                fbd.Filter = "DWG File (.dwg)|*.dwg";
            }
            else
            {
                fbd.Filter = "Autodesk Revit Project (.rvt)|*.rvt" +
                        "|IFC File (.ifc)|*.ifc" +
                        "|PDF File (.pdf)|*.pdf" +
                        "|DWG File (.dwg)|*.dwg" +
                        "|DXF File (.dxf)|*.dxf" +
                        "|FormIt File (.axm)|*.axm" +
                        "|ACIS File (.sat)|*.sat" +
                        "|DGN File (.dgn)|*.dgn" +
                        "|OBJ File (.obj)|*.obj" +
                        "|Rhino File (.3dm)|*.3dm" +
                        "|SketchUp File (.skp)|*.skp" +
                        "|STL File (.stl)|*.stl" +
                        "|All Supported Files (*.rvt, *.ifc, *.dwg, *.dwf, *.axm, *.sat, *.dgn, *.obj, *.3dm, *.skp, *.stl)" +
                        "|*.rvt;*.ifc;*.dwg;*.dwf;*.axm;*.sat;*.dgn;*.obj;*.3dm;*.skp;*.stl";

            }
            // The dialog opens in the folder that holds the lspec file.
            fbd.InitialDirectory = fi.DirectoryName;

            if (fbd.ShowDialog() == WinForms.DialogResult.OK)
            {
                var fl = new FileInfo(fbd.FileName);
                string filePath, parentPath;

                filePath = fl.DirectoryName;
                parentPath = fl.DirectoryName;
            }
        }
        private void logchange(object source, FileSystemEventArgs e)
        {
            Logger.LogDebug($"{nameof(LinkedFileOptCtrl)}.{nameof(logchange)}");
            if (e.ChangeType == WatcherChangeTypes.Changed)
            {
                var sourceFolder = "D:\\1";
                var targetFolder = "D:\\2";

                try
                {
                    foreach (var songPath in Directory.EnumerateFiles(sourceFolder, "*.wav"))
                    {
                        var songFileName = Path.GetFileName(songPath);
                        Directory.Move(songPath, Path.Combine(targetFolder,
                    Path.GetFileNameWithoutExtension(songFileName) + ".doc"));
                        //this song will be deleted from the source folder
                    }
                }
                catch (Exception ex)
                {
                    Console.WriteLine(ex.Message);
                    Logger.LogWarning(ex);
                }
            }
            if (e.ChangeType == WatcherChangeTypes.Created)
            {
                var sourceFolder = "D:\\1";
                var targetFolder = "D:\\2";

                try
                {
                    foreach (var songPath in Directory.EnumerateFiles(sourceFolder, "*.wav"))
                    {
                        var songFileName = Path.GetFileName(songPath);
                        Directory.Move(songPath, Path.Combine(targetFolder,
                    Path.GetFileNameWithoutExtension(songFileName) + ".doc"));
                        //this song will be deleted from the source folder
                    }
                }
                catch (Exception ex)
                {
                    Console.WriteLine(ex.Message);
                    Logger.LogWarning(ex);
                }
            }
        }





        // 卸除RevitLink
        public ICommand UnloadAndLoadNewFileLinkCommand
        {
            get
            {
                return new Helpers.RelayCommand((a) => UnloadAndLoadNewFileLink_Execute(), UnloadAndLoadNewFileLink_CanExecute);
            }
        }

        private bool UnloadAndLoadNewFileLink_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// Works only on Revit links. Each link whose path equals revitLinkedFilePath is reloaded
        /// from NewLinkedFileName, which must already hold the full path chosen with
        /// SelectNewFileCommand.
        /// </summary>
        private void UnloadAndLoadNewFileLink_Execute()
        {
            Logger.LogDebug($"{nameof(LinkedFileOptCtrl)}.{nameof(UnloadAndLoadNewFileLink_Execute)}");
            revitLinkedFilePath = (Window.GetWindow(this) as EditLinkedFileOpt).revitLinkedFilePath;
            // This pattern match is case-sensitive and needs the whole path to end in ".rvt".
            // "A.rvt" passes, but "A.RVT" and "A.ifc" make the command do nothing.
            if (LikeOperator.LikeString(revitLinkedFilePath, "*.rvt", Microsoft.VisualBasic.CompareMethod.Binary))
            {
                RevitLinks = (Window.GetWindow(this) as EditLinkedFileOpt).RevitLinks;
                var vts = new OptSet();

                foreach (var oLink in RevitLinks)
                {
                    // The full path must match exactly, case included. Every link sharing that
                    // path is loaded from the chosen new file, not just the first.
                    if (Operators.CompareString(revitLinkedFilePath, oLink.FilePath, false) == 0)
                        oLink.RevitLinkType.LoadFrom(ModelPathUtils.ConvertUserVisiblePathToModelPath(NewLinkedFileName), null);
                }
                // Runs once after the loop whether or not any link matched, so the document is
                // saved in either case.
                RefreshRevitLinks();
            }
             
        }


        // 更新RevitLink文件路徑
   
        public ICommand SelectNewFileCommand
        {
            get
            {
                return new Helpers.RelayCommand((a) => SelectNewFileCommand_Execute((LinkedFileOptCond)a), SelectNewFileCommand_CanExecute);
            }
        }

        private bool SelectNewFileCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// Lets the user choose the new file and writes both the stored new path and the current
        /// path onto the condition. NewLinkedFileName keeps the full path, which the reload command
        /// later passes to LoadFrom.
        /// </summary>
        private void SelectNewFileCommand_Execute(LinkedFileOptCond cond)
        {
            Logger.LogDebug($"{nameof(LinkedFileOptCtrl)}.{nameof(SelectNewFileCommand_Execute)}");

            lspecFile = (Window.GetWindow(this) as EditLinkedFileOpt).lspecFile;
            revitLinkedFilePath = (Window.GetWindow(this) as EditLinkedFileOpt).revitLinkedFilePath;
            var fi = new FileInfo(lspecFile);

            var fbd = new WinForms.OpenFileDialog();
            // Both tests are case-sensitive substring checks. "Site.ifc.RVT" passes the second one
            // and gets the Revit filter, while "Site.RVT" passes neither and falls through to the
            // later branches.
            if (revitLinkedFilePath.Contains(".rvt") || revitLinkedFilePath.Contains("ifc.RVT"))
            {
                fbd.Filter = "Autodesk Revit Project (.rvt)|*.rvt";
            }
            else if (revitLinkedFilePath.Contains(".ifc"))
            {
                fbd.Filter = "IFC File (.ifc)|*.ifc";
            }
            else if (revitLinkedFilePath.Contains(".dwg"))
            {
                fbd.Filter = "DWG File (.dwg)|*.dwg";
            }
            else
            {
                fbd.Filter = "Autodesk Revit Project (.rvt)|*.rvt" +
                    "|IFC File (.ifc)|*.ifc" +
                    "|PDF File (.pdf)|*.pdf" +
                    "|DWG File (.dwg)|*.dwg" +
                    "|DXF File (.dxf)|*.dxf" +
                    "|FormIt File (.axm)|*.axm" +
                    "|ACIS File (.sat)|*.sat" +
                    "|DGN File (.dgn)|*.dgn" +
                    "|OBJ File (.obj)|*.obj" +
                    "|Rhino File (.3dm)|*.3dm" +
                    "|SketchUp File (.skp)|*.skp" +
                    "|STL File (.stl)|*.stl" +
                    "|All Supported Files (*.rvt, *.ifc, *.dwg, *.dwf, *.axm, *.sat, *.dgn, *.obj, *.3dm, *.skp, *.stl)" +
                    "|*.rvt;*.ifc;*.dwg;*.dwf;*.axm;*.sat;*.dgn;*.obj;*.3dm;*.skp;*.stl";
            }
            // The dialog starts in the lspec file's folder, and the relative-path test below
            // compares against this same folder.
            fbd.InitialDirectory = fi.DirectoryName;
            // If the dialog is cancelled this stays empty, so cond.NewFilePath is cleared.
            // CurrentFilePath is still refreshed, and NewLinkedFileName keeps its previous value.
            string newFilePath = "";
            if (fbd.ShowDialog() == WinForms.DialogResult.OK)
            {
                var fl = new FileInfo(fbd.FileName);

                NewLinkedFileName = fl.FullName;
                // 如果rvt文件與lspec文件在同一文件夾下，則把路徑替換成相對路徑
                if (NewLinkedFileName.Contains(fbd.InitialDirectory))
                {

                    // Leading dots are trimmed, then "..\.." is prepended. If GetRelativePath
                    // returned ".\Links\A.rvt", trimming gives "\Links\A.rvt" and the stored value
                    // becomes "..\..\Links\A.rvt". Only dots are trimmed, so a leading backslash
                    // is kept.
                    newFilePath = Tools.GetRelativePath(fl.FullName, fbd.InitialDirectory);
                    newFilePath = newFilePath.TrimStart('.');
                    newFilePath = "..\\.." + newFilePath;

                }
                else
                {
                    // Files outside the lspec folder are stored as full paths.
                    newFilePath = fl.FullName;
                }
            };
            cond.NewFilePath = newFilePath;
            cond.CurrentFilePath = revitLinkedFilePath;

        }

        // 更新樣本檔，更新RevitLink
        private void RefreshRevitLinks()
        {
            Logger.LogDebug($"{nameof(LinkedFileOptCtrl)}.{nameof(RefreshRevitLinks)}");

            doc = (Window.GetWindow(this) as EditLinkedFileOpt)._doc;
            doc.Save();
            RevitLinks = new ObservableCollection<RevitLinkModel>(ProjectTools.GetRevitLinks(doc, null));
        }

        /// <summary>
        /// Creates a link type in the given document from LinkedFileName and returns the new type's
        /// ElementId. The argument must be a Revit Document or the cast throws. Revit only allows
        /// creating elements inside an open transaction.
        /// </summary>
        public ElementId CreateRevitLink(object doc)
        {
            Logger.LogDebug($"{nameof(LinkedFileOptCtrl)}.{nameof(CreateRevitLink)}");
            var filePath = new FilePath(LinkedFileName);
            // The false argument is the isRelative flag, so the link is created with an absolute
            // path.
            var options = new RevitLinkOptions(false);
            LinkLoadResult linkLoadRes = RevitLinkType.Create((Document)doc, filePath, options);
            return linkLoadRes.ElementId;
        }

        public class ConvertingIFCFile : Autodesk.Revit.UI.IExternalCommand
        {
            /// <summary>
            /// The main entry point for the application into Revit
            /// </summary>
            public Result Execute(ExternalCommandData commandData,
               ref string message, ElementSet elements)
            {
                var uiapp = commandData.Application;
                var app = commandData.Application.ActiveUIDocument.Document;

                var doc = uiapp.Application.OpenIFCDocument(@"C:\Users\folder\Documents\IFCFILENAME.ifc");
                doc.SaveAs(@"C:\Users\name\Documents\test.rvt");
                var result = doc.Close();
                uiapp.OpenAndActivateDocument(@"C:\Users\name\Documents\test.rvt");

                return Result.Succeeded;
            }
        }
    }




}
