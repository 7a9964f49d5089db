using System.CodeDom.Compiler;
using System.Diagnostics.CodeAnalysis;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using GarbeRen.Common;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Views
{
	[DesignerGenerated]
	public partial class AutoCloseWindow : Window
	{
		public AutoCloseWindow()
		{
			this.InitializeComponent();
		}

		/// <summary>
		/// Sleeping on the UI thread blocks the window, including the OK button, for three seconds
		/// before it closes itself with a true result.
		/// </summary>
		private void Window_Loaded(object sender, RoutedEventArgs e)
		{
			Thread.Sleep(3000);
			this.Button_Click(null, null);
		}

		private void Button_Click(object sender, RoutedEventArgs e)
		{
			Logger.LogDebug(string.Format("{0}.{1}", "AutoCloseWindow", "Button_Click"), null);
			this.DialogResult = new bool?(true);
			this.Close();
		}
	}
}
