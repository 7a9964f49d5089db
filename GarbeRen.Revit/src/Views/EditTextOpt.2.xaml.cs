#pragma warning disable CS0105
using Autodesk.Revit.DB;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.CodeDom.Compiler;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Media.Animation;

namespace GarbeRen.Revit.Views{
	[DesignerGenerated]
	public class EditTextOpt: Window, System.Windows.Markup.IComponentConnector {
		
		public Autodesk.Revit.DB.View ActiveView;
		
		public string lspecFile;
		
		public bool RedXClose;
		
		public bool IsDirty;
		
		public bool IsValid;
		
		public TextOpt OriginalOpt;
		
		private bool _contentLoaded;
		
		public static readonly DependencyProperty IsModalDialogProperty = 
			DependencyProperty.Register("IsModalDialog", typeof(bool), typeof(EditTextOpt));
		
		public static readonly DependencyProperty WaitingForRevitProperty = 
			DependencyProperty.Register("WaitingForRevit", typeof(bool), typeof(EditTextOpt));
		
		public static readonly DependencyProperty ErrorMessageProperty = 
			DependencyProperty.Register("ErrorMessage", typeof(string), typeof(EditTextOpt));
		
		public static readonly DependencyProperty SelElemCountProperty = 
			DependencyProperty.Register("SelElemCount", typeof(int), typeof(EditTextOpt));
		
		public static readonly DependencyProperty EditOptProperty = 
			DependencyProperty.Register("EditOpt", typeof(GarbeRen.Revit.Models.TextOpt), typeof(EditTextOpt));
		
		public bool IsModalDialog {
			get {
				return Conversions.ToBoolean(GetValue(GarbeRen.Revit.Views.EditTextOpt.IsModalDialogProperty));
			}
			set {
				SetValue(GarbeRen.Revit.Views.EditTextOpt.IsModalDialogProperty, value);
			}
		}
		
		public bool WaitingForRevit {
			get {
				return Conversions.ToBoolean(GetValue(GarbeRen.Revit.Views.EditTextOpt.WaitingForRevitProperty));
			}
			set {
				SetValue(GarbeRen.Revit.Views.EditTextOpt.WaitingForRevitProperty, value);
			}
		}
		
		public string ErrorMessage {
			get {
				return Conversions.ToString(GetValue(GarbeRen.Revit.Views.EditTextOpt.ErrorMessageProperty));
			}
			set {
				SetValue(GarbeRen.Revit.Views.EditTextOpt.ErrorMessageProperty, value);
			}
		}
		
		public int SelElemCount {
			get {
				return Conversions.ToInteger(GetValue(GarbeRen.Revit.Views.EditTextOpt.SelElemCountProperty));
			}
			set {
				SetValue(GarbeRen.Revit.Views.EditTextOpt.SelElemCountProperty, value);
			}
		}
		
		public GarbeRen.Revit.Models.TextOpt EditOpt {
			get {
				return (GarbeRen.Revit.Models.TextOpt)(GetValue(GarbeRen.Revit.Views.EditTextOpt.EditOptProperty));
			}
			set {
				SetValue(GarbeRen.Revit.Views.EditTextOpt.EditOptProperty, value);
			}
		}
		
		private void RefreshLabels() {
			Logger.LogDebug((string.Format("{0}.{1}", "EditTextOpt", "RefreshLabels")) , null);
			
			WaitingForRevit = true;
			
			// Raises EventHandler (triggering Idling event)
			EditOpt.m_Handler.request = EditTextOptRequest.RefreshLabels;
			EditOpt.m_ExEvent.Raise();
		}
		
		private void Window_Loaded(object sender, RoutedEventArgs e) {
			if (IsModalDialog != true) {
				RefreshLabels();
			}
		}
		
		private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e) {
			if (IsModalDialog != true) {
				if (WaitingForRevit) {
					e.Cancel = true;
					return;
				}
				if (RedXClose) {
					e.Cancel = true;
					SaveAndClose();
				}
			}
		}
		
		private void Window_Closed(object sender, System.EventArgs e) {
			if (IsModalDialog != true) {
				DataContext = null;
				EditOpt.m_ExEvent.Dispose();
				EditOpt.m_ExEvent = null;
				EditOpt.m_Handler = null;
				ExtApp.thisApp.EditTextOpt = null;
			}
		}
		
		private void SaveAndClose() {
			Logger.LogDebug((string.Format("{0}.{1}", "EditTextOpt", "SaveAndClose")) , null);
			
			RedXClose = false;
			
			// We'll check dirty and prompt to save. After we prompt, regardless of
			// what they choose, then we will request close.
			if (IsDirty && IsValid && System.Windows.MessageBox.Show("Save changes to Text Option?", "Save?", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes) {
				foreach (var selCond in EditOpt.Conditions) {
					selCond.Rule = (new OptRule(lspecFile, selCond.Rule)) .GetRuleString();
				}
				
				WaitingForRevit = true;
				
				EditOpt.m_Handler.request = EditTextOptRequest.SaveAndClose;
				EditOpt.m_ExEvent.Raise();
			} else {
				// Raises EventHandler (triggering Idling event)
				// which will execute backend delegate
				EditOpt.m_Handler.request = EditTextOptRequest.Close;
				EditOpt.m_ExEvent.Raise();
			}
		}
		
		private void btnPickAnotherTextOption_Click(object sender, RoutedEventArgs e) {
			Logger.LogDebug((string.Format("{0}.{1}", "EditTextOpt", "btnPickAnotherTextOption_Click")) , null);
			
			// We'll raise EventHandler, which will trigger Idling event
			WaitingForRevit = true;
			EditOpt.m_Handler.request = EditTextOptRequest.PickAnotherTextOpt;
			EditOpt.m_ExEvent.Raise();
		}

#region AddCondCommand
		
		public ICommand AddCondCommand => new RelayCommand((a0) => AddCondCommand_Execute(), a0 => AddCondCommand_CanExecute(a0));
		
		private bool AddCondCommand_CanExecute(object obj) {
			return true;
		}
		
		private void AddCondCommand_Execute() {
			Logger.LogDebug((string.Format("{0}.{1}", "EditTextOpt", "AddCondCommand_Execute")) , null);
			
			var newCond = new TextOptCond(EditOpt, "");
			EditOpt.Conditions.Add(newCond);
			EditOpt.SelCond = newCond;
		}
#endregion
#region DelCondCommand
		
		public ICommand DelCondCommand => new RelayCommand((a0) => DelCondCommand_Execute((TextOptCond)a0), a0 => DelCondCommand_CanExecute(a0));
		
		private bool DelCondCommand_CanExecute(object obj) {
			if (EditOpt.Conditions.Count > 0) {
				return true;
			} else {
				return false;
			}
		}
		
		private void DelCondCommand_Execute(TextOptCond cond) {
			Logger.LogDebug((string.Format("{0}.{1}", "EditTextOpt", "DelCondCommand_Execute")) , null);
			
			EditOpt.Conditions.Remove(cond);
		}
#endregion
#region SaveCommand
		
		public ICommand SaveCommand => new RelayCommand((a0) => SaveCommand_Execute(), a0 => SaveCommand_CanExecute());
		
		private bool SaveCommand_CanExecute() {
			if (EditOpt.Conditions.Count < 1 && OriginalOpt.Conditions.Count == 1 && string.IsNullOrEmpty(OriginalOpt.Conditions[0].Rule)) {
				IsDirty = false;
                IsValid = true;
                ErrorMessage = "";
				return false;
			}
			
			// Check dirty
			bool isDirty = false;
			if (EditOpt.Conditions.Count == OriginalOpt.Conditions.Count) {
				for (int i = 0, loopTo = EditOpt.Conditions.Count - 1; i <= loopTo; ++i) {
					var editCond = EditOpt.Conditions[i];
					if (editCond.Rule.ToLower().Trim() != OriginalOpt.Conditions[i].Rule.ToLower().Trim()
						|| (editCond.Prefix ?? "") != (OriginalOpt.Conditions[i].Prefix ?? "")
						|| (editCond.Text ?? "") != (OriginalOpt.Conditions[i].Text ?? "")
						|| (editCond.Suffix ?? "") != (OriginalOpt.Conditions[i].Suffix ?? "")
						|| editCond.ReplaceText != OriginalOpt.Conditions[i].ReplaceText) {
						isDirty = true;
						break;
					}
				}
				
				if (isDirty != true) {
					IsDirty = false;
                    IsValid = true;
                    ErrorMessage = "";
					return false;
				} else {
					IsDirty = true;
				}
			} else {
				IsDirty = true;
			}
			
			// Check valid
			foreach (var cond in EditOpt.Conditions) {
				if (string.IsNullOrEmpty(cond.Rule)) {
					IsValid = false;
                    ErrorMessage = "'Rule' cannot be empty.";
					return false;
				}
				var rule = new OptRule(lspecFile, cond.Rule);
				var firstInvalid = rule.ValidRule(lspecFile);
				if (firstInvalid != null) {
					IsValid = false;
                    ErrorMessage = "Rule error near ' " +( firstInvalid.DisplayText  + " '" );
					return false;
				}
				if (string.IsNullOrEmpty(cond.Prefix) && string.IsNullOrEmpty(cond.Suffix) && cond.ReplaceText != true) {
					IsValid = false;
                    ErrorMessage = "Please specify optional text.";
					return false;
				}
			}
			
			IsValid = true;
            ErrorMessage = "";
			return true;
		}
		
		private void SaveCommand_Execute() {
			Logger.LogDebug((string.Format("{0}.{1}", "EditTextOpt", "SaveCommand_Execute")) , null);
			
			// Format rules
			foreach (var selCond in EditOpt.Conditions) {
				selCond.Rule = (new OptRule(lspecFile, selCond.Rule)) .GetRuleString();
			}
			
			// Handle based on where we were called from - Modal or Modeless
			if (IsModalDialog) {
				DialogResult = true;
				Close();
			} else {
				WaitingForRevit = true;
				
				// Raises EventHandler (triggering Idling event)
				// which will execute backend delegate
				EditOpt.m_Handler.request = EditTextOptRequest.Save;
				EditOpt.m_ExEvent.Raise();
			}
		}
#endregion
#region CloseCommand
		
		public ICommand CloseCommand => new RelayCommand((a0) => CloseCommand_Execute(), a0 => CloseCommand_CanExecute());
		
		private bool CloseCommand_CanExecute() {
			return true;
		}
		
		private void CloseCommand_Execute() {
			Logger.LogDebug((string.Format("{0}.{1}", "EditTextOpt", "CloseCommand_Execute")) , null);
			
			// Handle based on where we were called from - Modal or Modeless
			if (IsModalDialog) {
				DialogResult = false;
				Close();
			} else {
				SaveAndClose();
			}
		}
#endregion

		public EditTextOpt(Autodesk.Revit.DB.View v) {
			
			RedXClose = true;
			IsDirty = false;
			IsValid = false;
			
			InitializeComponent();
			ActiveView = v;
			EditOpt = new TextOpt(null);
			
			// Keep original options for comparison later. We'll compare the 
			// original against the edited version and prompt to save as needed.
			OriginalOpt = new TextOpt(null);
			
            DataContext = this;
		}
		
		internal virtual Button btnDelCond { get; set; }
		
		internal virtual Button btnAddCond { get; set; }
		
		internal virtual TabControl tcConditions { get; set; }
		
		internal virtual Button btnSave { get; set; }
		
		internal virtual Button btnClose { get; set; }
		
		internal virtual Button btnOk { get; set; }
		
		internal virtual Button btnCancel { get; set; }

		#pragma warning disable 414, 3021, 8981

		[DebuggerNonUserCode()]
		[GeneratedCode("PresentationBuildTasks", "10.0.7.0")]
		public void InitializeComponent() {
			if (_contentLoaded) {
				return;
			}
			_contentLoaded = true;
			var resourceLocater = new System.Uri("/GarbeRen.Revit;V27.1.0.0;component/views/edittextopt.xaml", System.UriKind.Relative);
			
			System.Windows.Application.LoadComponent(this, resourceLocater);
		}
		
		#pragma warning restore 414, 3021, 8981
		
		#pragma warning disable 414, 3021, 8981
		
		[DebuggerNonUserCode()]
		[GeneratedCode("PresentationBuildTasks", "10.0.7.0")]
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void Connect(int connectionId, object target) {
			if (connectionId == 1) {
				((EditTextOpt)(target)).Loaded += Window_Loaded;
				((EditTextOpt)(target)).Closed += Window_Closed;
				((EditTextOpt)(target)).Closing += Window_Closing;
				return;
			}
			if (connectionId == 2) {
				((Button)(target)) .Click += btnPickAnotherTextOption_Click;
				return;
			}
			if (connectionId == 3) {
				btnDelCond = (Button)(target);
				return;
			}
			if (connectionId == 4) {
				btnAddCond = (Button)(target);
				return;
			}
			if (connectionId == 5) {
				tcConditions = (TabControl)(target);
				return;
			}
			if (connectionId == 6) {
				btnSave = (Button)(target);
				return;
			}
			if (connectionId == 7) {
				btnClose = (Button)(target);
				return;
			}
			if (connectionId == 8) {
				btnOk = (Button)(target);
				return;
			}
			if (connectionId == 9) {
				btnCancel = (Button)(target);
				return;
			}
			_contentLoaded = true;
		}
		
		#pragma warning restore 414, 3021, 8981
	}
}
