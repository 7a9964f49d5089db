#pragma warning disable IDE1006
#pragma warning disable CA1416
using System;
using System.CodeDom.Compiler;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Markup;
using System.Windows.Shapes;
using System.Xml.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Visual;
using Autodesk.Revit.Exceptions;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using Microsoft.VisualBasic.CompilerServices;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Revit;
using GarbeRen.Revit.Revit.Helpers;
using GarbeRen.Revit.Revit.SelectionFilters;
using GarbeRen.Revit.ViewModels;
using Application = System.Windows.Application;
using GarbeRen.Revit;

namespace GarbeRen.Revit.Views;

[DesignerGenerated]
public class EditLinkedFileOpt : Window, IComponentConnector
{
	public View ActiveView;

	public string lspecFile;

	public bool RedXClose;

	public bool IsDirty;

	public bool IsValid;

	public LinkedFileOpt OriginalOpt;

	public LinkedFile OriginalOpt2;

	public CADLinkedFile OriginalOpt3;

	public RevitLinkModel rlm;

	public ObservableCollection<RevitLinkModel> RevitLinks;

	public Document _doc;

	public ExternalCommandData commandData;

	public static readonly DependencyProperty IsActiveViewLinkedFileOptProperty = DependencyProperty.Register("IsActiveViewLinkedFileOpt", typeof(bool), typeof(EditLinkedFileOpt));

	public static readonly DependencyProperty IsModalDialogProperty = DependencyProperty.Register("IsModalDialog", typeof(bool), typeof(EditLinkedFileOpt));

	public static readonly DependencyProperty WaitingForRevitProperty = DependencyProperty.Register("WaitingForRevit", typeof(bool), typeof(EditLinkedFileOpt));

	public static readonly DependencyProperty EditRevitLinksProperty = DependencyProperty.Register("EditRevitLinks", typeof(bool), typeof(EditLinkedFileOpt));

	public static readonly DependencyProperty ErrorMessageProperty = DependencyProperty.Register("ErrorMessage", typeof(string), typeof(EditLinkedFileOpt));

	public static readonly DependencyProperty EditOptProperty = DependencyProperty.Register("EditOpt", typeof(LinkedFileOpt), typeof(EditLinkedFileOpt));

	public static readonly DependencyProperty EditOpt2Property = DependencyProperty.Register("EditOpt2", typeof(LinkedFile), typeof(EditLinkedFileOpt));

	public static readonly DependencyProperty EditOpt3Property = DependencyProperty.Register("EditOpt3", typeof(CADLinkedFile), typeof(EditLinkedFileOpt));

	public static readonly DependencyProperty revitLinkedFilePathNameProperty = DependencyProperty.Register("revitLinkedFilePath", typeof(string), typeof(EditLinkedFileOpt));

	public static readonly DependencyProperty newRevitLinkedFilePathNameProperty = DependencyProperty.Register("newRevitLinkedFilePath", typeof(string), typeof(EditLinkedFileOpt));

	public static readonly DependencyProperty newRulesProperty = DependencyProperty.Register("newRules", typeof(string), typeof(EditLinkedFileOpt));

	public static readonly DependencyProperty RevitCategoryNameProperty = DependencyProperty.Register("RevitCategoryName", typeof(string), typeof(EditLinkedFileOpt));

	public static readonly DependencyProperty OriginalLinkedFileProperty = DependencyProperty.Register("OriginalLinkedFile", typeof(LinkedFile), typeof(EditLinkedFileOpt));

	public static readonly DependencyProperty tmpLotJobSheetSetProperty = DependencyProperty.Register("tmpLotJobSheetSet", typeof(LinkedFile), typeof(EditLinkedFileOpt));

	[AccessedThroughProperty("btnDelCond")]
	private Button _btnDelCond;

	[AccessedThroughProperty("btnAddCond")]
	private Button _btnAddCond;

	[AccessedThroughProperty("tcConditions")]
	private TabControl _tcConditions;

	[AccessedThroughProperty("btnOk")]
	private Button _btnOk;

	[AccessedThroughProperty("btnCancel")]
	private Button _btnCancel;

	private bool _contentLoaded;

	public bool IsActiveViewLinkedFileOpt
	{
		get
		{
			return Conversions.ToBoolean(GetValue(IsActiveViewLinkedFileOptProperty));
		}
		set
		{
			SetValue(IsActiveViewLinkedFileOptProperty, value);
		}
	}

	public bool IsModalDialog
	{
		get
		{
			return Conversions.ToBoolean(GetValue(IsModalDialogProperty));
		}
		set
		{
			SetValue(IsModalDialogProperty, value);
		}
	}

	public bool WaitingForRevit
	{
		get
		{
			return Conversions.ToBoolean(GetValue(WaitingForRevitProperty));
		}
		set
		{
			SetValue(WaitingForRevitProperty, value);
		}
	}

	public bool EditRevitLinks
	{
		get
		{
			return Conversions.ToBoolean(GetValue(EditRevitLinksProperty));
		}
		set
		{
			SetValue(EditRevitLinksProperty, value);
		}
	}

	public string ErrorMessage
	{
		get
		{
			return Conversions.ToString(GetValue(ErrorMessageProperty));
		}
		set
		{
			SetValue(ErrorMessageProperty, value);
		}
	}

	public LinkedFileOpt EditOpt
	{
		get
		{
			return (LinkedFileOpt)GetValue(EditOptProperty);
		}
		set
		{
			SetValue(EditOptProperty, value);
		}
	}

	public LinkedFile EditOpt2
	{
		get
		{
			return (LinkedFile)GetValue(EditOpt2Property);
		}
		set
		{
			SetValue(EditOpt2Property, value);
		}
	}

	public CADLinkedFile EditOpt3
	{
		get
		{
			return (CADLinkedFile)GetValue(EditOpt3Property);
		}
		set
		{
			SetValue(EditOpt3Property, value);
		}
	}

	public string revitLinkedFilePath
	{
		get
		{
			return Conversions.ToString(GetValue(revitLinkedFilePathNameProperty));
		}
		set
		{
			SetValue(revitLinkedFilePathNameProperty, value);
		}
	}

	public string newRevitLinkedFilePath
	{
		get
		{
			return Conversions.ToString(GetValue(newRevitLinkedFilePathNameProperty));
		}
		set
		{
			SetValue(newRevitLinkedFilePathNameProperty, value);
		}
	}

	public string newRules
	{
		get
		{
			return Conversions.ToString(GetValue(newRulesProperty));
		}
		set
		{
			SetValue(newRulesProperty, value);
		}
	}

	public string RevitCategoryName
	{
		get
		{
			return Conversions.ToString(GetValue(RevitCategoryNameProperty));
		}
		set
		{
			SetValue(RevitCategoryNameProperty, value);
		}
	}

	public LinkedFile OriginalLinkedFile
	{
		get
		{
			return (LinkedFile)GetValue(OriginalLinkedFileProperty);
		}
		set
		{
			SetValue(OriginalLinkedFileProperty, value);
		}
	}

	public LinkedFile tmpLotJobSheetSet
	{
		get
		{
			return (LinkedFile)GetValue(tmpLotJobSheetSetProperty);
		}
		set
		{
			SetValue(tmpLotJobSheetSetProperty, value);
		}
	}

	private void RefreshLabels()
	{
		Logger.LogDebug($"{"EditLinkedFileOpt"}.{"RefreshLabels"}");
		WaitingForRevit = true;
		EditOpt.m_Handler.cond = null;
		EditOpt.m_ExEvent.Raise();
	}

	private void Window_Loaded(object sender, RoutedEventArgs e)
	{
		if (EditRevitLinks)
		{
			if (Operators.CompareString(RevitCategoryName, "RVT Links", TextCompare: false) == 0)
			{
				ObservableCollection<RevitLinkModel> revitLinks = new ObservableCollection<RevitLinkModel>(ProjectTools.GetRevitLinks(_doc));
				int num = 0;
				foreach (LinkedFileOptCond item in EditOpt.Conditions.ToList())
				{
					if (EditOpt.Conditions[num].Rule != "" && EditOpt.Conditions[num].NewFilePath != "")
					{
						OptRule optRule = new OptRule(lspecFile, EditOpt.Conditions[num].Rule);
						LinkedFileOptCtrl linkedFileOptCtrl = new LinkedFileOptCtrl(EditOpt.Conditions[num].NewFilePath, EditOpt.Conditions[num].Rule);
						EditOpt2.OriginalFilePath = revitLinkedFilePath;
						foreach (RevitLinkModel item2 in revitLinks)
						{
							if (Operators.CompareString(item2.FilePath, revitLinkedFilePath, TextCompare: false) == 0)
							{
								EditOpt2.RevitLinkModel2.RevitLinkType = item2.RevitLinkType;
								break;
							}
						}
					}
				}
			}
			else if (Operators.CompareString(RevitCategoryName, "CAD Links", TextCompare: false) == 0)
			{
				ObservableCollection<CADLinkModel> cADLinks = new ObservableCollection<CADLinkModel>(ProjectTools.GetCADLinks(_doc));
				int num2 = 0;
				foreach (LinkedFileOptCond item3 in EditOpt.Conditions.ToList())
				{
					if (EditOpt.Conditions[num2].Rule != "" && EditOpt.Conditions[num2].NewFilePath != "")
					{
						OptRule optRule2 = new OptRule(lspecFile, EditOpt.Conditions[num2].Rule);
						LinkedFileOptCtrl linkedFileOptCtrl2 = new LinkedFileOptCtrl(EditOpt.Conditions[num2].NewFilePath, EditOpt.Conditions[num2].Rule);
						EditOpt3.OriginalFilePath = revitLinkedFilePath;
						foreach (CADLinkModel item4 in cADLinks)
						{
							if (Operators.CompareString(item4.FilePath, revitLinkedFilePath, TextCompare: false) == 0)
							{
								EditOpt3.CADLinkModel2.CADLinkType = item4.CADLinkType;
								break;
							}
						}
					}
				}
			}
		}
		GarbeRen.Revit.Helpers.WpfFocusHelper.FocusFirstTabItem(tcConditions);
	}

	private void Window_Closing(object sender, global::System.ComponentModel.CancelEventArgs e)
	{
		if (!IsModalDialog)
		{
			if (WaitingForRevit)
			{
				e.Cancel = true;
			}
			else if (RedXClose)
			{
				e.Cancel = true;
				RedXClose = false;
				base.Dispatcher.BeginInvoke(new Action(Close));
			}
		}
	}

	private void Window_Closed(object sender, EventArgs e)
	{
		base.DataContext = null;
	}

	private void SaveAndClose()
	{
		Logger.LogDebug($"{"EditLinkedFileOpt"}.{"SaveAndClose"}");
		RedXClose = false;
		if (revitLinkedFilePath.Contains(".rvt") || revitLinkedFilePath.Contains(".ifc"))
		{
			ObservableCollection<RevitLinkModel> observableCollection = new ObservableCollection<RevitLinkModel>(ProjectTools.GetRevitLinks(_doc));
			if (IsDirty && IsValid && MessageBox.Show("Save changes to Linked File Option?", "Save?", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
			{
				foreach (LinkedFileOptCond condition in EditOpt.Conditions)
				{
					OptRule optRule = new OptRule(lspecFile, condition.Rule);
					LinkedFileOptCtrl linkedFileOptCtrl = new LinkedFileOptCtrl(condition.NewFilePath, condition.Rule);
					condition.Rule = optRule.GetRuleString();
					EditOpt2.Rules = optRule.GetRuleString();
					EditOpt2.OriginalFilePath = revitLinkedFilePath;
					EditOpt2.NewFilePath = condition.NewFilePath;
					foreach (RevitLinkModel item in observableCollection)
					{
						if (Operators.CompareString(item.FilePath, revitLinkedFilePath, TextCompare: false) == 0)
						{
							EditOpt2.RevitLinkModel2.RevitLinkType = item.RevitLinkType;
							break;
						}
					}
				}
				base.DialogResult = true;
				Close();
				return;
			}
			foreach (LinkedFileOptCond condition2 in EditOpt.Conditions)
			{
				OptRule optRule2 = new OptRule(lspecFile, condition2.Rule);
				LinkedFileOptCtrl linkedFileOptCtrl2 = new LinkedFileOptCtrl(condition2.NewFilePath, condition2.Rule);
				condition2.Rule = optRule2.GetRuleString();
				EditOpt2.Rules = optRule2.GetRuleString();
				EditOpt2.OriginalFilePath = revitLinkedFilePath;
				EditOpt2.NewFilePath = condition2.NewFilePath;
				foreach (RevitLinkModel item2 in observableCollection)
				{
					if (Operators.CompareString(item2.FilePath, revitLinkedFilePath, TextCompare: false) == 0)
					{
						EditOpt2.RevitLinkModel2.RevitLinkType = item2.RevitLinkType;
						break;
					}
				}
			}
			base.DialogResult = false;
			Close();
			return;
		}
		if (!revitLinkedFilePath.Contains(".dwg"))
		{
			return;
		}
		ObservableCollection<CADLinkModel> observableCollection2 = new ObservableCollection<CADLinkModel>(ProjectTools.GetCADLinks(_doc));
		if (IsDirty && IsValid && MessageBox.Show("Save changes to Linked File Option?", "Save?", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
		{
			foreach (LinkedFileOptCond condition3 in EditOpt.Conditions)
			{
				OptRule optRule3 = new OptRule(lspecFile, condition3.Rule);
				LinkedFileOptCtrl linkedFileOptCtrl3 = new LinkedFileOptCtrl(condition3.NewFilePath, condition3.Rule);
				condition3.Rule = optRule3.GetRuleString();
				EditOpt3.Rules = optRule3.GetRuleString();
				EditOpt3.OriginalFilePath = revitLinkedFilePath;
				EditOpt3.NewFilePath = condition3.NewFilePath;
				foreach (CADLinkModel item3 in observableCollection2)
				{
					if (Operators.CompareString(item3.FilePath, revitLinkedFilePath, TextCompare: false) == 0)
					{
						EditOpt3.CADLinkModel2.CADLinkType = item3.CADLinkType;
						break;
					}
				}
			}
			base.DialogResult = true;
			Close();
			return;
		}
		foreach (LinkedFileOptCond condition4 in EditOpt.Conditions)
		{
			OptRule optRule4 = new OptRule(lspecFile, condition4.Rule);
			LinkedFileOptCtrl linkedFileOptCtrl4 = new LinkedFileOptCtrl(condition4.NewFilePath, condition4.Rule);
			condition4.Rule = optRule4.GetRuleString();
			EditOpt3.Rules = optRule4.GetRuleString();
			EditOpt3.OriginalFilePath = revitLinkedFilePath;
			EditOpt3.NewFilePath = condition4.NewFilePath;
			foreach (CADLinkModel item4 in observableCollection2)
			{
				if (Operators.CompareString(item4.FilePath, revitLinkedFilePath, TextCompare: false) == 0)
				{
					EditOpt3.CADLinkModel2.CADLinkType = item4.CADLinkType;
					break;
				}
			}
		}
		base.DialogResult = false;
		Close();
	}

	private void btnPickAnotherLinkedFileOption_Click(object sender, RoutedEventArgs e)
	{
		Logger.LogDebug($"{"EditLinkedFileOpt"}.{"btnPickAnotherLinkedFileOption_Click"}");
		UIDocument uIDocument = new UIDocument(_doc);
		EditLinkedFileOpt editLinkedFileOpt = this;
		bool flag = true;
		if (editLinkedFileOpt.IsDirty)
		{
			if (editLinkedFileOpt.IsValid)
			{
				MessageBox.Show("Save changes to Linked File Option?", "Save?", MessageBoxButton.YesNo, MessageBoxImage.Question);
			}
			else if (MessageBox.Show("Discard changes to Linked File Option?", "Discard?", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.No)
			{
				flag = false;
			}
		}
		if (flag)
		{
			editLinkedFileOpt.Visibility = System.Windows.Visibility.Collapsed;
			EditLinkedFiledOptHandler m_Handler = editLinkedFileOpt.EditOpt.m_Handler;
			ExternalEvent m_ExEvent = editLinkedFileOpt.EditOpt.m_ExEvent;
			ObservableCollection<RevitLinkModel> revitLinks = new ObservableCollection<RevitLinkModel>(ProjectTools.GetRevitLinks(_doc));
			ISelectionFilter selectionFilter = new SelObjectOptionFilter();
			Reference reference = uIDocument.Selection.PickObject(ObjectType.Element, selectionFilter, "Select Object to Add/Edit Linked File Option");
			Element elem = _doc.GetElement(reference);
			List<ElementId> list = new List<ElementId>();
			Document linkDocument = ((RevitLinkInstance)elem).GetLinkDocument();
			list.Add(elem.Id);
			uIDocument.Selection.SetElementIds(list);
			uIDocument.RefreshActiveView();
			editLinkedFileOpt.ActiveView = _doc.ActiveView;
			editLinkedFileOpt.EditOpt = OptionTools.GetLinkedFileOption(_doc, elem);
			editLinkedFileOpt.EditOpt.Elems.Add(elem);
			editLinkedFileOpt.OriginalOpt = OptionTools.GetLinkedFileOption(_doc, editLinkedFileOpt.EditOpt.Elem);
			editLinkedFileOpt.OriginalOpt.Elems.Add(elem);
			foreach (RevitLinkModel item in revitLinks)
			{
				int num = checked(elem.Name.IndexOf(":") - 1);
				string value = elem.Name.Substring(0, num);
				if (Operators.CompareString(((Element)item.RevitLinkType).Name, value, TextCompare: false) == 0)
				{
				}
			}
			editLinkedFileOpt.EditOpt.m_Handler = m_Handler;
			editLinkedFileOpt.EditOpt.m_ExEvent = m_ExEvent;
			editLinkedFileOpt.Visibility = System.Windows.Visibility.Visible;
			RefreshLabels();
		}
		if (ExtApp.thisApp.EditLinkedFileOpt != null)
		{
			ExtApp.thisApp.EditLinkedFileOpt.WaitingForRevit = false;
		}
	}

	public ICommand AddCondCommand
	{
		get
		{
			return new RelayCommand((object _) => AddCondCommand_Execute(), AddCondCommand_CanExecute);
		}
	}

	private bool AddCondCommand_CanExecute(object obj)
	{
		return true;
	}

	private void AddCondCommand_Execute()
	{
		Logger.LogDebug($"{"EditLinkedFileOpt"}.{"AddCondCommand_Execute"}");
		LinkedFileOptCond linkedFileOptCond = new LinkedFileOptCond(EditOpt, "");
		EditOpt.Conditions.Add(linkedFileOptCond);
		EditOpt.SelCond = linkedFileOptCond;
	}

	public ICommand DelCondCommand
	{
		get
		{
			return new RelayCommand((object cond) => DelCondCommand_Execute((LinkedFileOptCond)cond), DelCondCommand_CanExecute);
		}
	}

	private bool DelCondCommand_CanExecute(object obj)
	{
		if (EditOpt.Conditions.Count > 0)
		{
			return true;
		}
		return false;
	}

	private void DelCondCommand_Execute(LinkedFileOptCond cond)
	{
		Logger.LogDebug($"{"EditLinkedFileOpt"}.{"DelCondCommand_Execute"}");
		EditOpt.Conditions.Remove(cond);
	}

	public ICommand SaveCommand
	{
		get
		{
			return new RelayCommand((object _) => SaveCommand_Execute(), (object _) => SaveCommand_CanExecute());
		}
	}

	private bool SaveCommand_CanExecute()
	{
		if (EditOpt.Conditions.Count < 1 && OriginalOpt.Conditions.Count == 1 && string.IsNullOrEmpty(OriginalOpt.Conditions[0].Rule))
		{
			IsDirty = false;
			IsValid = true;
			ErrorMessage = "";
			return false;
		}
		bool flag = false;
		if (EditOpt.Conditions.Count == OriginalOpt.Conditions.Count)
		{
			int num = checked(EditOpt.Conditions.Count - 1);
			for (int num2 = 0; num2 <= num; num2 = checked(num2 + 1))
			{
				if (Operators.CompareString(EditOpt.Conditions[num2].Rule.ToLower().Trim(), OriginalOpt.Conditions[num2].Rule.ToLower().Trim(), TextCompare: false) != 0)
				{
					flag = true;
					break;
				}
				if (EditOpt.Conditions[num2].ParameterId != null && OriginalOpt.Conditions[num2].ParameterId != null)
				{
					if (EditOpt.Conditions[num2].ParameterId.Value != OriginalOpt.Conditions[num2].ParameterId.Value)
					{
						flag = true;
						break;
					}
				}
				else if ((EditOpt.Conditions[num2].ParameterId != null || OriginalOpt.Conditions[num2].ParameterId != null) && (EditOpt.Conditions[num2].ParameterId != null || OriginalOpt.Conditions[num2].ParameterId != null))
				{
					flag = true;
					break;
				}
				if (EditOpt.Conditions[num2].ElementId != null && OriginalOpt.Conditions[num2].ElementId != null)
				{
					if (EditOpt.Conditions[num2].ElementId.Value != OriginalOpt.Conditions[num2].ElementId.Value)
					{
						flag = true;
						break;
					}
				}
				else if ((EditOpt.Conditions[num2].ElementId != null || OriginalOpt.Conditions[num2].ElementId != null) && (EditOpt.Conditions[num2].ElementId != null || OriginalOpt.Conditions[num2].ElementId != null))
				{
					flag = true;
					break;
				}
				if (Operators.CompareString(EditOpt.Conditions[num2].OptValue, OriginalOpt.Conditions[num2].OptValue, TextCompare: false) != 0)
				{
					flag = true;
					break;
				}
			}
			if (!flag)
			{
				IsDirty = false;
				IsValid = true;
				ErrorMessage = "";
				return false;
			}
			IsDirty = true;
		}
		else
		{
			IsDirty = true;
		}
		foreach (LinkedFileOptCond condition in EditOpt.Conditions)
		{
			if (string.IsNullOrEmpty(condition.Rule))
			{
				IsValid = false;
				ErrorMessage = "'Rule' cannot be empty.";
				return false;
			}
			RulePart rulePart = new OptRule(lspecFile, condition.Rule).ValidRule(lspecFile);
			if (rulePart != null)
			{
				IsValid = false;
				ErrorMessage = "Rule error near ' " + rulePart.DisplayText + " '";
				return false;
			}
			if (string.IsNullOrEmpty(condition.NewFilePath))
			{
				IsValid = false;
				ErrorMessage = "'New File Path' cannot be empty.";
				return false;
			}
		}
		IsValid = true;
		ErrorMessage = "";
		return true;
	}

	private void SaveCommand_Execute()
	{
		Logger.LogDebug($"{"EditLinkedFileOpt"}.{"SaveCommand_Execute"}");
		int num = 0;
		if (revitLinkedFilePath.Contains(".rvt") || revitLinkedFilePath.Contains(".ifc"))
		{
			ObservableCollection<RevitLinkModel> observableCollection = new ObservableCollection<RevitLinkModel>(ProjectTools.GetRevitLinks(_doc));
			{
				foreach (LinkedFileOptCond condition in EditOpt.Conditions)
				{
					OptRule optRule = new OptRule(lspecFile, condition.Rule);
					condition.Rule = optRule.GetRuleString();
					EditOpt2.Rules = optRule.GetRuleString();
					EditOpt.Conditions[num].Rule = condition.Rule;
					EditOpt2.OriginalFilePath = revitLinkedFilePath;
					EditOpt.Conditions[num].NewFilePath = condition.NewFilePath;
					EditOpt2.NewFilePath = condition.NewFilePath;
					foreach (RevitLinkModel item in observableCollection)
					{
						if (Operators.CompareString(item.FilePath, revitLinkedFilePath, TextCompare: false) == 0)
						{
							EditOpt2.RevitLinkModel2.RevitLinkType = item.RevitLinkType;
							break;
						}
					}
					num = checked(num + 1);
				}
			}
			base.DialogResult = true;
			Close();
			return;
		}
		if (EditOpt3 == null)
		{
			return;
		}
		ObservableCollection<CADLinkModel> observableCollection2 = new ObservableCollection<CADLinkModel>(ProjectTools.GetCADLinks(_doc));
		{
			foreach (LinkedFileOptCond condition2 in EditOpt.Conditions)
			{
				OptRule optRule2 = new OptRule(lspecFile, condition2.Rule);
				condition2.Rule = optRule2.GetRuleString();
				EditOpt3.Rules = optRule2.GetRuleString();
				EditOpt.Conditions[num].Rule = condition2.Rule;
				EditOpt3.OriginalFilePath = revitLinkedFilePath;
				EditOpt.Conditions[num].NewFilePath = condition2.NewFilePath;
				EditOpt3.NewFilePath = condition2.NewFilePath;
				foreach (CADLinkModel item2 in observableCollection2)
				{
					if (item2.FilePath.Contains(revitLinkedFilePath))
					{
						EditOpt3.CADLinkModel2.CADLinkType = item2.CADLinkType;
						break;
					}
				}
				num = checked(num + 1);
			}
		}
		base.DialogResult = true;
		Close();
	}

	public ICommand CloseCommand
	{
		get
		{
			return new RelayCommand((object _) => CloseCommand_Execute(), (object _) => CloseCommand_CanExecute());
		}
	}

	private bool CloseCommand_CanExecute()
	{
		return true;
	}

	private void CloseCommand_Execute()
	{
		Logger.LogDebug($"{"EditLinkedFileOpt"}.{"CloseCommand_Execute"}");
		base.DialogResult = false;
		Close();
	}

	public ICommand SelectNewFileCommand
	{
		get
		{
			return new RelayCommand((object cond) => SelectNewFileCommand_Execute((LinkedFileOptCond)cond), SelectNewFileCommand_CanExecute);
		}
	}

	private bool SelectNewFileCommand_CanExecute(object obj)
	{
		return true;
	}

	private void SelectNewFileCommand_Execute(LinkedFileOptCond cond)
	{
		Logger.LogDebug($"{"EditLinkedFileOpt"}.{"SelectNewFileCommand_Execute"}");
		FileInfo fileInfo = new FileInfo(lspecFile);
		System.Windows.Forms.OpenFileDialog openFileDialog = new System.Windows.Forms.OpenFileDialog();
		openFileDialog.Filter = "Autodesk Revit Project (.rvt)|*.rvt|IFC File (.ifc)|*.ifc|PDF File (.pdf)|*.pdf|DWG File (.dwg)|*.dwg|DXF File (.dxf)|*.dxf|FormIt File (.axm)|*.axm|ACIS File (.sat)|*.sat|DGN File (.dgn)|*.dgn|OBJ File (.obj)|*.obj|Rhino File (.3dm)|*.3dm|SketchUp File (.skp)|*.skp|STL File (.stl)|*.stl|All Supported Files (*.rvt, *.ifc, *.dwg, *.dwf, *.axm, *.sat, *.dgn, *.obj, *.3dm, *.skp, *.stl)|*.rvt;*.ifc;*.dwg;*.dwf;*.axm;*.sat;*.dgn;*.obj;*.3dm;*.skp;*.stl";
		openFileDialog.InitialDirectory = fileInfo.DirectoryName;
		if (openFileDialog.ShowDialog() == System.Windows.Forms.DialogResult.OK)
		{
			FileInfo fileInfo2 = new FileInfo(openFileDialog.FileName);
			newRevitLinkedFilePath = fileInfo2.FullName;
		}
	}

	public EditLinkedFileOpt(View v, Document doc, string filePath, string revitCategory)
	{
		RedXClose = true;
		IsDirty = false;
		IsValid = false;
		InitializeComponent();
		ActiveView = v;
		revitLinkedFilePath = filePath;
		RevitCategoryName = revitCategory;
		if (revitLinkedFilePath.Contains(".rvt") || revitLinkedFilePath.Contains(".ifc"))
		{
			EditOpt2 = new LinkedFile();
			OriginalOpt2 = new LinkedFile();
		}
		else
		{
			EditOpt3 = new CADLinkedFile();
			OriginalOpt3 = new CADLinkedFile();
		}
		_doc = doc;
		base.DataContext = this;
	}

	public EditLinkedFileOpt(View v, Document doc, string filePath, string revitCategory, string newFilePath, string rules)
	{
		RedXClose = true;
		IsDirty = false;
		IsValid = false;
		InitializeComponent();
		ActiveView = v;
		EditOpt = new LinkedFileOpt(null);
		EditOpt2 = new LinkedFile();
		EditOpt3 = new CADLinkedFile();
		OriginalOpt = new LinkedFileOpt(null);
		OriginalOpt2 = new LinkedFile();
		OriginalOpt3 = new CADLinkedFile();
		revitLinkedFilePath = filePath;
		RevitCategoryName = revitCategory;
		newRevitLinkedFilePath = newFilePath;
		newRules = rules;
		EditRevitLinks = true;
		_doc = doc;
		base.DataContext = this;
	}

	public EditLinkedFileOpt(View v, Document doc, ObservableCollection<LinkedFileOptCond> EditOptConditions, string filePath, string revitCategory)
	{
		RedXClose = true;
		IsDirty = false;
		IsValid = false;
		InitializeComponent();
		ActiveView = v;
		EditOpt = new LinkedFileOpt(null);
		EditOpt.Conditions.RemoveAt(0);
		EditOpt.Conditions = EditOptConditions;
		EditOpt2 = new LinkedFile();
		EditOpt3 = new CADLinkedFile();
		OriginalOpt = new LinkedFileOpt(null);
		OriginalOpt2 = new LinkedFile();
		OriginalOpt3 = new CADLinkedFile();
		revitLinkedFilePath = filePath;
		RevitCategoryName = revitCategory;
		EditRevitLinks = true;
		_doc = doc;
		base.DataContext = this;
	}

	internal virtual Button btnDelCond
	{
		get
		{
			return _btnDelCond;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_btnDelCond = value;
		}
	}

	internal virtual Button btnAddCond
	{
		get
		{
			return _btnAddCond;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_btnAddCond = value;
		}
	}

	internal virtual TabControl tcConditions
	{
		get
		{
			return _tcConditions;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_tcConditions = value;
		}
	}

	internal virtual Button btnOk
	{
		get
		{
			return _btnOk;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_btnOk = value;
		}
	}

	internal virtual Button btnCancel
	{
		get
		{
			return _btnCancel;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
		set
		{
			_btnCancel = value;
		}
	}

	[DebuggerNonUserCode]
	[GeneratedCode("PresentationBuildTasks", "10.0.7.0")]
	public void InitializeComponent()
	{
		if (!_contentLoaded)
		{
			_contentLoaded = true;
			Uri resourceLocator = new Uri("/GarbeRen.Revit;V27.1.2.0;component/views/editlinkedfileopt.xaml", UriKind.Relative);
			System.Windows.Application.LoadComponent(this, resourceLocator);
		}
	}

	[DebuggerNonUserCode]
	[GeneratedCode("PresentationBuildTasks", "10.0.7.0")]
	[EditorBrowsable(EditorBrowsableState.Never)]
	public void Connect(int connectionId, object target)
	{
		switch (connectionId)
		{
		case 1:
			((EditLinkedFileOpt)target).Loaded += Window_Loaded;
			break;
		case 2:
			btnDelCond = (System.Windows.Controls.Button)target;
			break;
		case 3:
			btnAddCond = (System.Windows.Controls.Button)target;
			break;
		case 4:
			tcConditions = (TabControl)target;
			break;
		case 5:
			btnOk = (System.Windows.Controls.Button)target;
			break;
		case 6:
			btnCancel = (System.Windows.Controls.Button)target;
			break;
		default:
			_contentLoaded = true;
			break;
		}
	}
}
