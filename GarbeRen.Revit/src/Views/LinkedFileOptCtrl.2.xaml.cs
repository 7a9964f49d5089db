/*
 * Lets the user edit one linked-file option condition (a LinkedFileOptCond held as DataContext or
 * passed as the command parameter) and swap a Revit link to a new file. Each command first copies
 * the spec file path, the current link path, the link list or the document from the hosting
 * EditLinkedFileOpt window, so the control assumes it sits in that window. SelectNewFile records
 * the chosen file both as an absolute NewLinkedFileName and as a possibly relative NewFilePath on
 * the condition. UnloadAndLoadNewFileLink then reloads every matching link type from
 * NewLinkedFileName, saves the document and rebuilds the link list, so a file should be selected
 * before it runs.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Common.Views;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Helpers;
using Microsoft.VisualBasic.CompilerServices;

using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.IO;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Forms;

namespace GarbeRen.Revit.Views
{
	public partial class LinkedFileOptCtrl : System.Windows.Controls.UserControl
	{
		/// <summary>
		/// Copied from the host window before use; its folder is the dialogs' starting folder and
		/// the base for relative paths.
		/// </summary>
		public string lspecFile;

		/// <summary>
		/// Path of the link being replaced, refreshed from the host window by the commands and
		/// compared exactly against each RevitLinkModel.FilePath.
		/// </summary>
		public string revitLinkedFilePath;

		/// <summary>
		/// Starts as the host window's list; after a reload it is replaced by a fresh list, which
		/// only this field sees.
		/// </summary>
		public ObservableCollection<RevitLinkModel> RevitLinks;

		public Document doc;

		/// <summary>
		/// Each get builds a new RelayCommand; the bound parameter must be a LinkedFileOptCond or
		/// the cast inside the delegate throws.
		/// </summary>
		public ICommand RuleBuilderCommand
		{
			get
			{
				RelayCommand command = new RelayCommand(delegate(object parameter)
				{
					this.RuleBuilderCommand_Execute((LinkedFileOptCond)parameter);
				}, new Predicate<object>(this.RuleBuilderCommand_CanExecute));
				return command;
			}
		}

		/// <summary>
		/// Always true, so the button is never disabled.
		/// </summary>
		private bool RuleBuilderCommand_CanExecute(object obj)
		{
			return true;
		}

		public ObservableCollection<DirectoryInfo> LinkedFile
		{
			get
			{
				return (ObservableCollection<DirectoryInfo>)base.GetValue(LinkedFileOptCtrl.LinkedFileProperty);
			}
			set
			{
				base.SetValue(LinkedFileOptCtrl.LinkedFileProperty, value);
			}
		}

		/// <summary>
		/// Source path that CreateRevitLink links into a document.
		/// </summary>
		public string LinkedFileName
		{
			get
			{
				return Conversions.ToString(base.GetValue(LinkedFileOptCtrl.LinkedFileNameProperty));
			}
			set
			{
				base.SetValue(LinkedFileOptCtrl.LinkedFileNameProperty, value);
			}
		}

		public string CurrentLinkedFileName
		{
			get
			{
				return Conversions.ToString(base.GetValue(LinkedFileOptCtrl.CurrentLinkedFileNameProperty));
			}
			set
			{
				base.SetValue(LinkedFileOptCtrl.CurrentLinkedFileNameProperty, value);
			}
		}

		/// <summary>
		/// Absolute path of the file picked in SelectNewFileCommand_Execute;
		/// UnloadAndLoadNewFileLink_Execute loads links from it.
		/// </summary>
		public string NewLinkedFileName
		{
			get
			{
				return Conversions.ToString(base.GetValue(LinkedFileOptCtrl.NewLinkedFileNameProperty));
			}
			set
			{
				base.SetValue(LinkedFileOptCtrl.NewLinkedFileNameProperty, value);
			}
		}

		public ObservableCollection<RevitLinkModel> RevitLinkList
		{
			get
			{
				return (ObservableCollection<RevitLinkModel>)base.GetValue(LinkedFileOptCtrl.RevitLinkListProperty);
			}
			set
			{
				base.SetValue(LinkedFileOptCtrl.RevitLinkListProperty, value);
			}
		}

		/// <summary>
		/// Opens the rule editor on the condition's current rule. When the control is not inside an
		/// EditLinkedFileOpt window the spec path stays empty, and the builder and option groups
		/// are loaded with that empty path.
		/// </summary>
		private void RuleBuilderCommand_Execute(LinkedFileOptCond cond)
		{
			Logger.LogDebug(string.Format("{0}.{1}", "LinkedFileOptCtrl", "RuleBuilderCommand_Execute"), null);
			string text = "";
			if (Window.GetWindow(this) is EditLinkedFileOpt)
			{
				text = ((EditLinkedFileOpt)Window.GetWindow(this)).lspecFile;
			}
			RuleBuilder ruleBuilder = new RuleBuilder(text);
			ruleBuilder.Rule = new OptRule(text, cond.Rule);
			ruleBuilder.OptGroups = GarbeRenXml.GetOptGroups(text, null, null, true);
			// ShowDialog returns null or false on cancel; GetValueOrDefault treats both as false,
			// so only OK writes the rule back.
			bool? flag = ruleBuilder.ShowDialog();
			if (flag.GetValueOrDefault())
			{
				cond.Rule = ruleBuilder.Rule.GetRuleString();
			}
			// Returns keyboard focus to the rule text box after the dialog closes.
			this.tbRule.Focus();
		}

		public LinkedFileOptCtrl()
		{
			this.InitializeComponent();
		}

		/// <summary>
		/// Seeds a fresh condition for editing an existing entry; CurrentFilePath stays unset until
		/// a file is chosen or GetCurrentPath runs.
		/// </summary>
		public LinkedFileOptCtrl(string EditNewFilePath, string EditRule)
		{
			this.InitializeComponent();
			base.DataContext = new LinkedFileOptCond
			{
				Rule = EditRule,
				NewFilePath = EditNewFilePath
			};
		}

		/// <summary>
		/// Writes the current link path into the condition and returns the same string.
		/// </summary>
		private object GetCurrentPath(LinkedFileOptCond cond)
		{
			Logger.LogDebug(string.Format("{0}.{1}", "LinkedFileOptCtrl", "GetCurrentPath"), null);
			cond.CurrentFilePath = this.revitLinkedFilePath;
			return this.revitLinkedFilePath;
		}

		/// <summary>
		/// Registered without metadata, so each property defaults to null and has no change
		/// callback.
		/// </summary>
		public static readonly DependencyProperty LinkedFileProperty = 
		DependencyProperty.Register("LinkedFile", typeof(ObservableCollection<DirectoryInfo>), typeof(LinkedFileOptCtrl));

		public static readonly DependencyProperty LinkedFileNameProperty = 
		DependencyProperty.Register("LinkedFileName", typeof(string), typeof(LinkedFileOptCtrl));

		public static readonly DependencyProperty CurrentLinkedFileNameProperty = 
		DependencyProperty.Register("CurrentLinkedFileName", typeof(string), typeof(LinkedFileOptCtrl));

		public static readonly DependencyProperty NewLinkedFileNameProperty = 
		DependencyProperty.Register("NewLinkedFileName", typeof(string), typeof(LinkedFileOptCtrl));

		public static readonly DependencyProperty RevitLinkListProperty = 
		DependencyProperty.Register("RevitLinkList", typeof(ObservableCollection<RevitLinkModel>), typeof(LinkedFileOptCtrl));

		/// <summary>
		/// ウォッチャーのイベント処理
		/// </summary>
		private void logchange(object source, FileSystemEventArgs e)
		{
			Logger.LogDebug(string.Format("{0}.{1}", "LinkedFileOptCtrl", "logchange"), null);
			if (e.ChangeType == WatcherChangeTypes.Changed)
			{
				string t = "D:\\1";
				string t2 = "D:\\2";
				try
				{
					foreach (string text in Directory.EnumerateFiles(t, "*.wav"))
					{
						string fileName = Path.GetFileName(text);
						Directory.Move(text, Path.Combine(t2, Path.GetFileNameWithoutExtension(fileName) + ".doc"));
					}
				}
				catch (Exception ex)
				{
					ProjectData.SetProjectError(ex);
					Exception ex2 = ex;
					Console.WriteLine(ex2.Message);
					Logger.LogWarning(ex2);
					ProjectData.ClearProjectError();
				}
			}
			if (e.ChangeType == WatcherChangeTypes.Created)
			{
				string t3 = "D:\\1";
				string t4 = "D:\\2";
				try
				{
					foreach (string text2 in Directory.EnumerateFiles(t3, "*.wav"))
					{
						string fileName2 = Path.GetFileName(text2);
						Directory.Move(text2, Path.Combine(t4, Path.GetFileNameWithoutExtension(fileName2) + ".doc"));
					}
				}
				catch (Exception ex3)
				{
					ProjectData.SetProjectError(ex3);
					Exception ex4 = ex3;
					Console.WriteLine(ex4.Message);
					Logger.LogWarning(ex4);
					ProjectData.ClearProjectError();
				}
			}
		}

		public ICommand UnloadAndLoadNewFileLinkCommand
		{
			get
			{
				RelayCommand command = new RelayCommand(delegate(object parameter)
				{
					this.UnloadAndLoadNewFileLink_Execute();
				}, new Predicate<object>(this.UnloadAndLoadNewFileLink_CanExecute));
				return command;
			}
		}

		private bool UnloadAndLoadNewFileLink_CanExecute(object obj)
		{
			return true;
		}

		/// <summary>
		/// Runs only when the current link path matches "*.rvt" under a binary, case-sensitive
		/// Like, so "A.rvt" proceeds while "A.RVT" does nothing.
		/// </summary>
		private void UnloadAndLoadNewFileLink_Execute()
		{
			Logger.LogDebug(string.Format("{0}.{1}", "LinkedFileOptCtrl", "UnloadAndLoadNewFileLink_Execute"), null);
			this.revitLinkedFilePath = ((EditLinkedFileOpt)Window.GetWindow(this)).revitLinkedFilePath;
			if (LikeOperator.LikeString(this.revitLinkedFilePath, "*.rvt", Microsoft.VisualBasic.CompareMethod.Binary))
			{
				this.RevitLinks = ((EditLinkedFileOpt)Window.GetWindow(this)).RevitLinks;
				OptSet optSet = new OptSet();
				foreach (RevitLinkModel revitLinkModel in this.RevitLinks)
				{
					// A text-compare flag of false means a binary, exact-case comparison. Every
					// link whose path matches is loaded from the chosen new file, not just the first.
					if (Operators.CompareString(this.revitLinkedFilePath, revitLinkModel.FilePath, false) == 0)
					{
						// Converts the absolute path chosen earlier into a ModelPath and reloads
						// this link type from it.
						revitLinkModel.RevitLinkType.LoadFrom(ModelPathUtils.ConvertUserVisiblePathToModelPath(this.NewLinkedFileName), null);
					}
				}
				// Saves the document and reloads the list so later comparisons see the new link
				// paths.
				this.RefreshRevitLinks();
				return;
			}
			return;
		}

		public ICommand SelectNewFileCommand
		{
			get
			{
				RelayCommand command = new RelayCommand(delegate(object parameter)
				{
					this.SelectNewFileCommand_Execute((LinkedFileOptCond)parameter);
				}, new Predicate<object>(this.SelectNewFileCommand_CanExecute));
				return command;
			}
		}

		private bool SelectNewFileCommand_CanExecute(object obj)
		{
			return true;
		}

		/// <summary>
		/// Chooses a file to replace the current link and stores its path on the condition.
		/// </summary>
		private void SelectNewFileCommand_Execute(LinkedFileOptCond cond)
		{
			Logger.LogDebug(string.Format("{0}.{1}", "LinkedFileOptCtrl", "SelectNewFileCommand_Execute"), null);
			this.lspecFile = ((EditLinkedFileOpt)Window.GetWindow(this)).lspecFile;
			this.revitLinkedFilePath = ((EditLinkedFileOpt)Window.GetWindow(this)).revitLinkedFilePath;
			FileInfo fileInfo = new FileInfo(this.lspecFile);
			OpenFileDialog openFileDialog = new OpenFileDialog();
			// Branches are tested in order with case-sensitive Contains, so the first match wins:
			// "a.rvt" gets the Revit filter, "a.ifc" the IFC filter, and "a.RVT" falls through to
			// the full list.
			if (this.revitLinkedFilePath.Contains(".rvt") || this.revitLinkedFilePath.Contains("ifc.RVT"))
			{
				openFileDialog.Filter = "Autodesk Revit Project (.rvt)|*.rvt";
			}
			else if (this.revitLinkedFilePath.Contains(".ifc"))
			{
				openFileDialog.Filter = "IFC File (.ifc)|*.ifc";
			}
			else if (this.revitLinkedFilePath.Contains(".dwg"))
			{
				openFileDialog.Filter = "DWG File (.dwg)|*.dwg";
			}
			else
			{
				openFileDialog.Filter = "Autodesk Revit Project (.rvt)|*.rvt|IFC File (.ifc)|*.ifc|PDF File (.pdf)|*.pdf|DWG File (.dwg)|*.dwg|DXF File (.dxf)|*.dxf|FormIt File (.axm)|*.axm|ACIS File (.sat)|*.sat|DGN File (.dgn)|*.dgn|OBJ File (.obj)|*.obj|Rhino File (.3dm)|*.3dm|SketchUp File (.skp)|*.skp|STL File (.stl)|*.stl|All Supported Files (*.rvt, *.ifc, *.dwg, *.dwf, *.axm, *.sat, *.dgn, *.obj, *.3dm, *.skp, *.stl)|*.rvt;*.ifc;*.dwg;*.dwf;*.axm;*.sat;*.dgn;*.obj;*.3dm;*.skp;*.stl";
			}
			// The dialog opens in the spec file's folder, which is also the base for the
			// relative-path test below.
			openFileDialog.InitialDirectory = fileInfo.DirectoryName;
			// Stays empty on cancel, so cancelling writes an empty NewFilePath to the condition
			// while NewLinkedFileName keeps any earlier value.
			string text = "";
			if (openFileDialog.ShowDialog() == DialogResult.OK)
			{
				FileInfo fileInfo2 = new FileInfo(openFileDialog.FileName);
				this.NewLinkedFileName = fileInfo2.FullName;
				// A substring test: a file anywhere below the spec file's folder gets a relative
				// path.
				if (this.NewLinkedFileName.Contains(openFileDialog.InitialDirectory))
				{
					// Leading dots are trimmed and "..\\.." is prefixed, so a result of
					// ".\\sub\\a.rvt" becomes "..\\..\\sub\\a.rvt".
					text = Tools.GetRelativePath(fileInfo2.FullName, openFileDialog.InitialDirectory).TrimStart(new char[]
					{
						'.'
					});
					text = "..\\.." + text;
				}
				else
				{
					// Files outside the spec folder keep their absolute path.
					text = fileInfo2.FullName;
				}
			}
			cond.NewFilePath = text;
			// Set on both OK and cancel, so the condition always ends up holding the window's
			// current link path.
			cond.CurrentFilePath = this.revitLinkedFilePath;
		}

		/// <summary>
		/// Takes the document from the host window, saves it and rebuilds RevitLinks from it; the
		/// save happens before the list is read.
		/// </summary>
		private void RefreshRevitLinks()
		{
			Logger.LogDebug(string.Format("{0}.{1}", "LinkedFileOptCtrl", "RefreshRevitLinks"), null);
			this.doc = ((EditLinkedFileOpt)Window.GetWindow(this))._doc;
			this.doc.Save();
			this.RevitLinks = new ObservableCollection<RevitLinkModel>(ProjectTools.GetRevitLinks(this.doc, null));
		}

		/// <summary>
		/// Takes the document as object and casts it, so a non-Document argument throws.
		/// RevitLinkOptions(false) requests an absolute link path, and the returned id is that of
		/// the new link type.
		/// </summary>
		public ElementId CreateRevitLink(object doc)
		{
			Logger.LogDebug(string.Format("{0}.{1}", "LinkedFileOptCtrl", "CreateRevitLink"), null);
			FilePath filePath = new FilePath(this.LinkedFileName);
			RevitLinkOptions revitLinkOptions = new RevitLinkOptions(false);
			LinkLoadResult linkLoadResult = RevitLinkType.Create((Document)doc, filePath, revitLinkOptions);
			return linkLoadResult.ElementId;
		}

		public ICommand AddLotExcludeFolderCommand
		{
			get
			{
				RelayCommand command = new RelayCommand(delegate(object parameter)
				{
					this.AddLotExcludeFolderCommand_Execute((LinkedFileOptCond)parameter);
				}, new Predicate<object>(this.AddLotExcludeFolderCommand_CanExecute));
				return command;
			}
		}

		private bool AddLotExcludeFolderCommand_CanExecute(object obj)
		{
			return true;
		}

		private void AddLotExcludeFolderCommand_Execute(LinkedFileOptCond cond)
		{
			Logger.LogDebug(string.Format("{0}.{1}", "LinkedFileOptCtrl", "AddLotExcludeFolderCommand_Execute"), null);
			this.lspecFile = ((EditLinkedFileOpt)Window.GetWindow(this)).lspecFile;
			FileInfo fileInfo = new FileInfo(this.lspecFile);
			OpenFileDialog openFileDialog = new OpenFileDialog();
			// Uses the condition's CurrentFilePath rather than the window's path, so it relies on
			// SelectNewFile or GetCurrentPath having filled it; the branches match in the same
			// order as in SelectNewFileCommand_Execute.
			if (cond.CurrentFilePath.Contains(".rvt"))
			{
				openFileDialog.Filter = "Autodesk Revit Project (.rvt)|*.rvt";
			}
			else if (cond.CurrentFilePath.Contains(".ifc"))
			{
				openFileDialog.Filter = "IFC File (.ifc)|*.ifc";
			}
			else if (cond.CurrentFilePath.Contains(".dwg"))
			{
				openFileDialog.Filter = "DWG File (.dwg)|*.dwg";
			}
			else
			{
				openFileDialog.Filter = "Autodesk Revit Project (.rvt)|*.rvt|IFC File (.ifc)|*.ifc|PDF File (.pdf)|*.pdf|DWG File (.dwg)|*.dwg|DXF File (.dxf)|*.dxf|FormIt File (.axm)|*.axm|ACIS File (.sat)|*.sat|DGN File (.dgn)|*.dgn|OBJ File (.obj)|*.obj|Rhino File (.3dm)|*.3dm|SketchUp File (.skp)|*.skp|STL File (.stl)|*.stl|All Supported Files (*.rvt, *.ifc, *.dwg, *.dwf, *.axm, *.sat, *.dgn, *.obj, *.3dm, *.skp, *.stl)|*.rvt;*.ifc;*.dwg;*.dwf;*.axm;*.sat;*.dgn;*.obj;*.3dm;*.skp;*.stl";
			}
			openFileDialog.InitialDirectory = fileInfo.DirectoryName;
			if (openFileDialog.ShowDialog() == DialogResult.OK)
			{
				FileInfo fileInfo2 = new FileInfo(openFileDialog.FileName);
				string text = fileInfo2.DirectoryName;
				text = fileInfo2.DirectoryName;
			}
		}

		/// <summary>
		/// External command that opens an IFC file as a document, saves it as a Revit project,
		/// closes it and then opens that saved project as the active document.
		/// </summary>
		public class ConvertingIFCFile : IExternalCommand
		{
			public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
			{
				UIApplication uiapplication = commandData.Application;
				Document document = commandData.Application.ActiveUIDocument.Document;
				string filename = "C:\\Users\\folder\\Documents\\IFCFILENAME.ifc";
				Document document2 = uiapplication.Application.OpenIFCDocument(filename);
				string pathName = "C:\\Users\\name\\Documents\\test.rvt";
				document2.SaveAs(pathName);
				bool flag = document2.Close();
				string pathName2 = "C:\\Users\\name\\Documents\\test.rvt";
				uiapplication.OpenAndActivateDocument(pathName2);
				return Result.Succeeded;
			}
		}
	}
}
