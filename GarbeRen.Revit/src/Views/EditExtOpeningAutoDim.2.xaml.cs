using System;
using System.CodeDom.Compiler;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Markup;
using Autodesk.Revit.DB;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Views
{
	[GeneratedCode("PresentationBuildTasks", "10.0.7.0")]
	[DesignerGenerated]
	public partial class EditExtOpeningAutoDim : Window, IComponentConnector
	{
		[field: AccessedThroughProperty("btnDelCond")]
		private Button _btnDelCond;

		[field: AccessedThroughProperty("btnAddCond")]
		private Button _btnAddCond;

		[field: AccessedThroughProperty("tcConditions")]
		private TabControl _tcConditions;

		[field: AccessedThroughProperty("btnSave")]
		private Button _btnSave;

		[field: AccessedThroughProperty("btnClose")]
		private Button _btnClose;

		[field: AccessedThroughProperty("btnOk")]
		private Button _btnOk;

		[field: AccessedThroughProperty("btnCancel")]
		private Button _btnCancel;

		private bool _contentLoaded;

		public string lspecFile;

		public bool RedXClose;

		public bool IsDirty;

		public bool IsValid;

		public ExtOpeningAutoDim OriginalOpt;

		public static readonly DependencyProperty IsModalDialogProperty = DependencyProperty.Register("IsModalDialog", typeof(bool), typeof(EditExtOpeningAutoDim));

		public static readonly DependencyProperty WaitingForRevitProperty = DependencyProperty.Register("WaitingForRevit", typeof(bool), typeof(EditExtOpeningAutoDim));

		public static readonly DependencyProperty ErrorMessageProperty = DependencyProperty.Register("ErrorMessage", typeof(string), typeof(EditExtOpeningAutoDim));

		public static readonly DependencyProperty SelElemCountProperty = DependencyProperty.Register("SelElemCount", typeof(int), typeof(EditExtOpeningAutoDim));

		public static readonly DependencyProperty EditOptProperty = DependencyProperty.Register("EditOpt", typeof(ExtOpeningAutoDim), typeof(EditExtOpeningAutoDim));

		public static readonly DependencyProperty SelCondProperty = DependencyProperty.Register("SelCond", typeof(ExtOpeningAutoDimCond), typeof(EditExtOpeningAutoDim));

		public bool IsModalDialog
		{
			get
			{
				return Conversions.ToBoolean(this.GetValue(EditExtOpeningAutoDim.IsModalDialogProperty));
			}
			set
			{
				this.SetValue(EditExtOpeningAutoDim.IsModalDialogProperty, value);
			}
		}

		public bool WaitingForRevit
		{
			get
			{
				return Conversions.ToBoolean(this.GetValue(EditExtOpeningAutoDim.WaitingForRevitProperty));
			}
			set
			{
				this.SetValue(EditExtOpeningAutoDim.WaitingForRevitProperty, value);
			}
		}

		public string ErrorMessage
		{
			get
			{
				return Conversions.ToString(this.GetValue(EditExtOpeningAutoDim.ErrorMessageProperty));
			}
			set
			{
				this.SetValue(EditExtOpeningAutoDim.ErrorMessageProperty, value);
			}
		}

		public int SelElemCount
		{
			get
			{
				return Conversions.ToInteger(this.GetValue(EditExtOpeningAutoDim.SelElemCountProperty));
			}
			set
			{
				this.SetValue(EditExtOpeningAutoDim.SelElemCountProperty, value);
			}
		}

		public ExtOpeningAutoDim EditOpt
		{
			get
			{
				return (ExtOpeningAutoDim)this.GetValue(EditExtOpeningAutoDim.EditOptProperty);
			}
			set
			{
				this.SetValue(EditExtOpeningAutoDim.EditOptProperty, value);
			}
		}

		public ExtOpeningAutoDimCond SelCond
		{
			get
			{
				return (ExtOpeningAutoDimCond)this.GetValue(EditExtOpeningAutoDim.SelCondProperty);
			}
			set
			{
				this.SetValue(EditExtOpeningAutoDim.SelCondProperty, value);
			}
		}

		private void RefreshLabels()
		{
			Logger.LogDebug(string.Format("{0}.{1}", "EditExtOpeningAutoDim", "RefreshLabels"), null);
			this.WaitingForRevit = true;
			EditOpt.m_Handler.cond = null;
			EditOpt.m_Handler.request = EditExtOpeningAutoDimRequest.RefreshLabels;
			EditOpt.m_ExEvent.Raise();
		}

		private void Window_Loaded(object sender, RoutedEventArgs e)
		{
			if (IsModalDialog)
			{
				return;
			}
			this.RefreshLabels();
		}

		private void Window_Closing(object sender, CancelEventArgs e)
		{
			if (IsModalDialog)
			{
				return;
			}
			if (this.WaitingForRevit)
			{
				e.Cancel = true;
			}
			else if (this.RedXClose)
			{
				e.Cancel = true;
				this.SaveAndClose();
			}
		}

		private void Window_Closed(object sender, EventArgs e)
		{
			checked
			{
				this.DataContext = null;
				if (IsModalDialog)
				{
					return;
				}
				EditOpt.m_ExEvent.Dispose();
				EditOpt.m_ExEvent = null;
				EditOpt.m_Handler = null;
				ExtApp.thisApp.EditExtOpeningAutoDim = null;
			}
		}

		private void SaveAndClose()
		{
			checked
			{
				Logger.LogDebug(string.Format("{0}.{1}", "EditExtOpeningAutoDim", "SaveAndClose"), null);
				this.RedXClose = false;
				if (this.IsDirty && this.IsValid && MessageBox.Show("Save changes to Exterio Opening Auto Dim?", "Save?", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
				{
					IEnumerator<ExtOpeningAutoDimCond> enumerator = null;
					try
					{
						enumerator = this.EditOpt.Conditions.GetEnumerator();
						while (enumerator.MoveNext())
						{
							ExtOpeningAutoDimCond current = enumerator.Current;
							OptRule optRule = new OptRule(this.lspecFile, current.Rule);
							current.Rule = optRule.GetRuleString();
						}
					}
					finally
					{
						if (enumerator != null)
						{
							enumerator.Dispose();
						}
					}
					this.WaitingForRevit = true;
					this.EditOpt.m_Handler.cond = null;
					this.EditOpt.m_Handler.request = EditExtOpeningAutoDimRequest.SaveAndClose;
					this.EditOpt.m_ExEvent.Raise();
				}
				else
				{
					this.EditOpt.m_Handler.cond = null;
					this.EditOpt.m_Handler.request = EditExtOpeningAutoDimRequest.Close;
					this.EditOpt.m_ExEvent.Raise();
				}
			}
		}

		private void btnPickAnotherExtOpeningAutoDimOption_Click(object sender, RoutedEventArgs e)
		{
			Logger.LogDebug(string.Format("{0}.{1}", "EditExtOpeningAutoDim", "btnPickAnotherExtOpeningAutoDimOption_Click"), null);
			this.WaitingForRevit = true;
			EditOpt.m_Handler.request = EditExtOpeningAutoDimRequest.PickAnotherExtOpeningAutoDimOpt;
			EditOpt.m_ExEvent.Raise();
		}

		public EditExtOpeningAutoDim()
		{
			this.RedXClose = true;
			this.IsDirty = false;
			this.IsValid = false;
			this.InitializeComponent();
			this.EditOpt = new ExtOpeningAutoDim();
			this.OriginalOpt = new ExtOpeningAutoDim();
			this.SelCond = EditOpt.Conditions[0];
			this.DataContext = this;
		}

		public ICommand AddCondCommand
		{
			[DebuggerNonUserCode]
			[MethodImpl(MethodImplOptions.NoInlining | MethodImplOptions.NoOptimization)]
			get
			{
				return new Helpers.RelayCommand((object a0) => this.AddCondCommand_Execute(), (object a0) => this.AddCondCommand_CanExecute(a0));
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining | MethodImplOptions.NoOptimization)]
		private bool AddCondCommand_CanExecute(object obj)
		{
			return true;
		}

		[MethodImpl(MethodImplOptions.NoInlining | MethodImplOptions.NoOptimization)]
		private void AddCondCommand_Execute()
		{
			Logger.LogDebug(string.Format("{0}.{1}", "EditExtOpeningAutoDim", "AddCondCommand_Execute"), null);
			ExtOpeningAutoDimCond extOpeningAutoDimCond = new ExtOpeningAutoDimCond(EditOpt, "");
			if (EditOpt.Views.Count > 0)
			{
				extOpeningAutoDimCond.SelView = EditOpt.Views[0];
			}
			EditOpt.Conditions.Add(extOpeningAutoDimCond);
			this.SelCond = extOpeningAutoDimCond;
		}

		public ICommand DelCondCommand
		{
			[DebuggerNonUserCode]
			[MethodImpl(MethodImplOptions.NoInlining | MethodImplOptions.NoOptimization)]
			get
			{
				return new Helpers.RelayCommand((object a0) => this.DelCondCommand_Execute((ExtOpeningAutoDimCond)a0), (object a0) => this.DelCondCommand_CanExecute(a0));
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining | MethodImplOptions.NoOptimization)]
		private bool DelCondCommand_CanExecute(object obj)
		{
			checked
			{
				return EditOpt.Conditions.Count > 0;
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining | MethodImplOptions.NoOptimization)]
		private void DelCondCommand_Execute(ExtOpeningAutoDimCond cond)
		{
			Logger.LogDebug(string.Format("{0}.{1}", "EditExtOpeningAutoDim", "DelCondCommand_Execute"), null);
			EditOpt.Conditions.Remove(cond);
		}

		public ICommand SaveCommand
		{
			[DebuggerNonUserCode]
			[MethodImpl(MethodImplOptions.NoInlining | MethodImplOptions.NoOptimization)]
			get
			{
				return new Helpers.RelayCommand((object a0) => this.SaveCommand_Execute(), (object a0) => this.SaveCommand_CanExecute());
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining | MethodImplOptions.NoOptimization)]
		private bool SaveCommand_CanExecute()
		{
			checked
			{
				if (EditOpt.Conditions.Count < 1 && OriginalOpt.Conditions.Count == 1 && OriginalOpt.Conditions[0].ViewId == null && !OriginalOpt.Conditions[0].IsFront && !OriginalOpt.Conditions[0].IsBack && !OriginalOpt.Conditions[0].IsLeft && !OriginalOpt.Conditions[0].IsRight && !OriginalOpt.Conditions[0].DimLeft && !OriginalOpt.Conditions[0].DimRight && !OriginalOpt.Conditions[0].DimCenter && string.IsNullOrEmpty(OriginalOpt.Conditions[0].Rule))
				{
					this.IsDirty = false;
					this.IsValid = true;
					this.ErrorMessage = "";
					return false;
				}
				IEnumerator<ExtOpeningAutoDimCond> enumerator = null;
				try
				{
					enumerator = EditOpt.Conditions.GetEnumerator();
					while (enumerator.MoveNext())
					{
						ExtOpeningAutoDimCond current = enumerator.Current;
						if (current.SelView == null)
						{
							this.IsValid = false;
							this.ErrorMessage = "Please select a View.";
							return false;
						}
						if (!current.IsFront && !current.IsBack && !current.IsLeft && !current.IsRight)
						{
							this.IsValid = false;
							this.ErrorMessage = "Please select an Orientation.";
							return false;
						}
						if (!current.DimLeft && !current.DimRight && !current.DimCenter)
						{
							this.IsValid = false;
							this.ErrorMessage = "Please select a Reference.";
							return false;
						}
						OptRule optRule = new OptRule(this.lspecFile, current.Rule);
						RulePart rulePart = optRule.ValidRule(this.lspecFile);
						if (rulePart != null)
						{
							this.IsValid = false;
							this.ErrorMessage = "Rule error near ' " + rulePart.DisplayText + " '";
							return false;
						}
					}
				}
				finally
				{
					if (enumerator != null)
					{
						enumerator.Dispose();
					}
				}
				bool flag = false;
				if (EditOpt.Conditions.Count == OriginalOpt.Conditions.Count)
				{
					int num = EditOpt.Conditions.Count - 1;
					for (int i = 0; i <= num; i++)
					{
						ExtOpeningAutoDimCond extOpeningAutoDimCond = EditOpt.Conditions[i];
						ExtOpeningAutoDimCond extOpeningAutoDimCond2 = OriginalOpt.Conditions[i];
						if (extOpeningAutoDimCond2.SelView == null || extOpeningAutoDimCond.SelView.Id.Value != extOpeningAutoDimCond2.SelView.Id.Value || extOpeningAutoDimCond.IsFront != extOpeningAutoDimCond2.IsFront || extOpeningAutoDimCond.IsBack != extOpeningAutoDimCond2.IsBack || extOpeningAutoDimCond.IsLeft != extOpeningAutoDimCond2.IsLeft || extOpeningAutoDimCond.IsRight != extOpeningAutoDimCond2.IsRight || extOpeningAutoDimCond.DimLeft != extOpeningAutoDimCond2.DimLeft || extOpeningAutoDimCond.DimRight != extOpeningAutoDimCond2.DimRight || extOpeningAutoDimCond.DimCenter != extOpeningAutoDimCond2.DimCenter || Operators.CompareString(extOpeningAutoDimCond.Rule.ToLower().Trim(), extOpeningAutoDimCond2.Rule.ToLower().Trim(), false) != 0)
						{
							flag = true;
							break;
						}
					}
					if (!flag)
					{
						this.IsDirty = false;
						this.IsValid = true;
						this.ErrorMessage = "";
						return false;
					}
					this.IsDirty = true;
				}
				else
				{
					this.IsDirty = true;
				}
				this.IsValid = true;
				this.ErrorMessage = "";
				return true;
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining | MethodImplOptions.NoOptimization)]
		private void SaveCommand_Execute()
		{
			checked
			{
				Logger.LogDebug(string.Format("{0}.{1}", "EditExtOpeningAutoDim", "SaveCommand_Execute"), null);
				IEnumerator<ExtOpeningAutoDimCond> enumerator = null;
				try
				{
					enumerator = EditOpt.Conditions.GetEnumerator();
					while (enumerator.MoveNext())
					{
						ExtOpeningAutoDimCond current = enumerator.Current;
						OptRule optRule = new OptRule(this.lspecFile, current.Rule);
						current.Rule = optRule.GetRuleString();
					}
				}
				finally
				{
					if (enumerator != null)
					{
						enumerator.Dispose();
					}
				}

				if (IsModalDialog)
				{
					DialogResult = true;
					Close();
				}
				else
				{
					this.WaitingForRevit = true;
					EditOpt.m_Handler.cond = null;
					EditOpt.m_Handler.request = EditExtOpeningAutoDimRequest.Save;
					EditOpt.m_ExEvent.Raise();
				}
			}
		}

		public ICommand CloseCommand
		{
			[DebuggerNonUserCode]
			[MethodImpl(MethodImplOptions.NoInlining | MethodImplOptions.NoOptimization)]
			get
			{
				return new Helpers.RelayCommand((object a0) => this.CloseCommand_Execute(), (object a0) => this.CloseCommand_CanExecute());
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining | MethodImplOptions.NoOptimization)]
		private bool CloseCommand_CanExecute()
		{
			return true;
		}

		[MethodImpl(MethodImplOptions.NoInlining | MethodImplOptions.NoOptimization)]
		private void CloseCommand_Execute()
		{
			Logger.LogDebug(string.Format("{0}.{1}", "EditExtOpeningAutoDim", "CloseCommand_Execute"), null);
			if (IsModalDialog)
			{
				DialogResult = false;
				Close();
			}
			else
			{
				this.SaveAndClose();
			}
		}

		internal virtual Button btnDelCond
		{
			[DebuggerNonUserCode]
			get
			{
				return this._btnDelCond;
			}
			[DebuggerNonUserCode]
			[MethodImpl(MethodImplOptions.Synchronized)]
			set
			{
				this._btnDelCond = value;
			}
		}

		internal virtual Button btnAddCond
		{
			[DebuggerNonUserCode]
			get
			{
				return this._btnAddCond;
			}
			[DebuggerNonUserCode]
			[MethodImpl(MethodImplOptions.Synchronized)]
			set
			{
				this._btnAddCond = value;
			}
		}

		internal virtual TabControl tcConditions
		{
			[DebuggerNonUserCode]
			get
			{
				return this._tcConditions;
			}
			[DebuggerNonUserCode]
			[MethodImpl(MethodImplOptions.Synchronized)]
			set
			{
				this._tcConditions = value;
			}
		}

		internal virtual Button btnSave
		{
			[DebuggerNonUserCode]
			get
			{
				return this._btnSave;
			}
			[DebuggerNonUserCode]
			[MethodImpl(MethodImplOptions.Synchronized)]
			set
			{
				this._btnSave = value;
			}
		}

		internal virtual Button btnClose
		{
			[DebuggerNonUserCode]
			get
			{
				return this._btnClose;
			}
			[DebuggerNonUserCode]
			[MethodImpl(MethodImplOptions.Synchronized)]
			set
			{
				this._btnClose = value;
			}
		}

		internal virtual Button btnOk
		{
			[DebuggerNonUserCode]
			get
			{
				return this._btnOk;
			}
			[DebuggerNonUserCode]
			[MethodImpl(MethodImplOptions.Synchronized)]
			set
			{
				this._btnOk = value;
			}
		}

		internal virtual Button btnCancel
		{
			[DebuggerNonUserCode]
			get
			{
				return this._btnCancel;
			}
			[DebuggerNonUserCode]
			[MethodImpl(MethodImplOptions.Synchronized)]
			set
			{
				this._btnCancel = value;
			}
		}

		[DebuggerNonUserCode]
		[MethodImpl(MethodImplOptions.NoInlining | MethodImplOptions.NoOptimization)]
		public void InitializeComponent()
		{
			if (this._contentLoaded)
			{
				return;
			}
			this._contentLoaded = true;
			Uri resourceLocator = new Uri("/GarbeRen.Revit;V27.1.0.0;component/views/editextopeningautodim.xaml", UriKind.Relative);
			Application.LoadComponent(this, resourceLocator);
		}

		[DebuggerNonUserCode]
		[MethodImpl(MethodImplOptions.NoInlining | MethodImplOptions.NoOptimization)]
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void Connect(int connectionId, object target)
		{
			switch (connectionId)
			{
			case 1:
				((EditExtOpeningAutoDim)target).Loaded += this.Window_Loaded;
				((EditExtOpeningAutoDim)target).Closed += this.Window_Closed;
				((EditExtOpeningAutoDim)target).Closing += this.Window_Closing;
				return;
			case 2:
				((ButtonBase)target).Click += this.btnPickAnotherExtOpeningAutoDimOption_Click;
				return;
			case 3:
				this.btnDelCond = (Button)target;
				return;
			case 4:
				this.btnAddCond = (Button)target;
				return;
			case 5:
				this.tcConditions = (TabControl)target;
				return;
			case 6:
				this.btnSave = (Button)target;
				return;
			case 7:
				this.btnClose = (Button)target;
				return;
			case 8:
				this.btnOk = (Button)target;
				return;
			case 9:
				this.btnCancel = (Button)target;
				return;
			}
			this._contentLoaded = true;
		}
	}
}
