/*
 * Dialog for editing a Revit solve routine: a Dynamo script path and a rule string, both read
 * against the spec file in lspecFile. The window is its own DataContext, so XAML binds to the
 * dependency properties below, and all handlers edit tmpSolveRoutine. The caller must set
 * lspecFile and tmpSolveRoutine before showing it. The OK command's CanExecute validates the
 * routine and fills ErrorMessage; executing it rewrites the rule and makes ShowDialog return true.
 */
using System.IO;
using System.Windows;
using System.Collections.ObjectModel;
using System.Windows.Forms;
using GarbeRen.Common;
using GarbeRen.Common.Views;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Helpers;
using System.Windows.Input;
using System;

namespace GarbeRen.Revit.Views
{
	public partial class EditSolveRoutine : Window
	{
		/// <summary>
		/// Spec file path. Relative routine paths are relative to it, and rules are parsed and
		/// validated against it. It must be set before the handlers run, because FileInfo throws on
		/// null.
		/// </summary>
		public string lspecFile;

		public static readonly DependencyProperty ErrorMessageProperty = DependencyProperty.Register(
		"ErrorMessage", typeof(string), typeof(EditSolveRoutine));
		public string ErrorMessage
		{
			get => ((string)this.GetValue(ErrorMessageProperty));
			set => this.SetValue(ErrorMessageProperty, value);
		}


		public static readonly DependencyProperty OriginalSolveRoutineProperty = DependencyProperty.Register(
			"OriginalSolveRoutine", typeof(RevitSolveRoutine), typeof(EditSolveRoutine));

		public RevitSolveRoutine OriginalSolveRoutine
		{
			get => ((RevitSolveRoutine)this.GetValue(OriginalSolveRoutineProperty));
			set => this.SetValue(OriginalSolveRoutineProperty, value);
		}

		/// <summary>
		/// Working copy changed by every handler here. It must be set before the window shows,
		/// since OkCommand_CanExecute reads it without a null check.
		/// </summary>
		public static readonly DependencyProperty tmpSolveRoutineProperty = DependencyProperty.Register(
			"tmpSolveRoutine", typeof(RevitSolveRoutine), typeof(EditSolveRoutine));

		public RevitSolveRoutine tmpSolveRoutine
		{
			get => ((RevitSolveRoutine)this.GetValue(tmpSolveRoutineProperty));
			set => this.SetValue(tmpSolveRoutineProperty, value);
		}

		public static readonly DependencyProperty ApplicationMacrosProperty = DependencyProperty.Register(
			"ApplicationMacros", typeof(ObservableCollection<string>), typeof(EditSolveRoutine));

		public ObservableCollection<string> ApplicationMacros
		{
			get => ((ObservableCollection<string>)this.GetValue(ApplicationMacrosProperty));
			set => this.SetValue(ApplicationMacrosProperty, value);
		}

		public static readonly DependencyProperty DocumentMacrosProperty = DependencyProperty.Register(
			"DocumentMacros", typeof(ObservableCollection<string>), typeof(EditSolveRoutine));

		public ObservableCollection<string> DocumentMacros
		{
			get => ((ObservableCollection<string>)this.GetValue(DocumentMacrosProperty));
			set => this.SetValue(DocumentMacrosProperty, value);
		}

		/// <summary>
		/// Stores the chosen .dyn file in the form IsRelativePath selects: relative to lspecFile,
		/// or the dialog's absolute path. Cancelling the dialog leaves RoutinePath unchanged.
		/// </summary>
		private void FilePath_Click(System.Object sender, RoutedEventArgs e)
		{
            Logger.LogDebug($"{this.GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

			var dlg = new OpenFileDialog();
			dlg.Filter = "Dynamo files (*.dyn)|*.dyn";

			if (dlg.ShowDialog() == System.Windows.Forms.DialogResult.OK)
			{
				var fi = new FileInfo(this.lspecFile);
				if (tmpSolveRoutine.IsRelativePath)
					tmpSolveRoutine.RoutinePath = Tools.GetRelativePath(dlg.FileName, this.lspecFile); 
				else
					tmpSolveRoutine.RoutinePath = dlg.FileName;
			}
		}

		/// <summary>
		/// Seeds RuleBuilder with the current rule parsed through OptRule and the option groups
		/// read from the spec file. The rule is replaced only when that dialog is accepted.
		/// </summary>
		private void RuleBuilder_Click(System.Object sender, RoutedEventArgs e)
		{
            Logger.LogDebug($"{this.GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

			var ruleBuilder = new RuleBuilder(this.lspecFile);
			ruleBuilder.Rule = new OptRule(this.lspecFile, this.tmpSolveRoutine.Rule);
			ruleBuilder.OptGroups = GarbeRenXml.GetOptGroups(this.lspecFile);
			if (ruleBuilder.ShowDialog() == true)
				this.tmpSolveRoutine.Rule = ruleBuilder.Rule.GetRuleString();
		}

        private void Ok()
        {
            Logger.LogDebug($"{this.GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            // The rule is parsed and written back as OptRule renders it, the same form
            // RuleBuilder_Click stores.
            var newRule = new OptRule(this.lspecFile, this.tmpSolveRoutine.Rule);
            this.tmpSolveRoutine.Rule = newRule.GetRuleString();

            // This makes the caller's ShowDialog return true. Cancel closes without it, so
            // ShowDialog returns false there.
            this.DialogResult = true;
			this.Close();
		}

		/// <summary>
		/// Converts the existing RoutinePath to match IsRelativePath. The absolute form resolves
		/// against the spec file's folder; for example, spec C:\p\q\a.xml and path ..\s.dyn give
		/// C:\p\s.dyn.
		/// </summary>
		private void Relative_Click(System.Object sender, RoutedEventArgs e)
		{
            Logger.LogDebug($"{this.GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

			var fileInfo = new FileInfo(this.lspecFile);

			if (tmpSolveRoutine.IsRelativePath)
				tmpSolveRoutine.RoutinePath = Tools.GetRelativePath(tmpSolveRoutine.RoutinePath, this.lspecFile);
			else
				tmpSolveRoutine.RoutinePath = System.IO.Path.GetFullPath(System.IO.Path.Combine(fileInfo.Directory.FullName, tmpSolveRoutine.RoutinePath));
		}

		// OK command
		public ICommand OkCommand
		{
			get
			{
				return new RelayCommand(o => OkCommand_Execute((OptSel)o), OkCommand_CanExecute);
			}
		}

		/// <summary>
		/// WPF calls this each time it re-queries the command, so it also keeps ErrorMessage
		/// current. An empty path is reported first. Otherwise ValidRule returns a bad rule part,
		/// or null when the rule is valid.
		/// </summary>
		private bool OkCommand_CanExecute(object obj)
		{
			if(string.IsNullOrEmpty(tmpSolveRoutine.RoutinePath))
			{
				ErrorMessage = "Routine Path cannot be empty.";
				return false;
			}
			else
			{
                var myRule = new OptRule(this.lspecFile, this.tmpSolveRoutine.Rule);

				var badRulePart = myRule.ValidRule(lspecFile);
				if (badRulePart != null)
				{
					ErrorMessage = "Rule error near ' " + badRulePart.DisplayText + " '";
					return false;
				}

				ErrorMessage = "";
				return true;
			}
		}

		private void OkCommand_Execute(OptSel sel)
		{
			Logger.LogDebug($"{this.GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
			Ok();
		}

		// Cancel command
		public ICommand CancelCommand
		{
			get
			{
				return new RelayCommand(o => CancelCommand_Execute((OptSel)o), CancelCommand_CanExecute);
			}
		}

		private bool CancelCommand_CanExecute(object obj)
		{
			return true;
		}

		private void CancelCommand_Execute(OptSel sel)
		{
			Logger.LogDebug($"{this.GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
			Close();
		}

		// This is the constructor
		public EditSolveRoutine(Autodesk.Revit.DB.Document doc)
		{
            InitializeComponent();

			ErrorMessage = "";

			// Populate the ApplicationMacros using all macro modules in the application
			this.ApplicationMacros = new ObservableCollection<string>();
			this.DocumentMacros = new ObservableCollection<string>();

			// Each entry is "module/macro" for every macro in every application-level module.
			// DocumentMacros stays empty here.
			foreach (var module in Autodesk.Revit.DB.Macros.MacroManager.GetMacroManager(doc.Application))
			{
				foreach (var macro in module)
					this.ApplicationMacros.Add(module.Name + "/" + macro.Name);
			}

			this.DataContext = this;
		}
	}
}
