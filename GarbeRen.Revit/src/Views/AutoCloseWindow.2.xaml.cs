using System;
using System.CodeDom.Compiler;
using System.Diagnostics.CodeAnalysis;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;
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
		/// Waits three seconds without blocking the window, including the OK button,
		/// before it closes itself with a true result.
		/// </summary>
		private void Window_Loaded(object sender, RoutedEventArgs e)
		{
			DispatcherTimer timer = new DispatcherTimer { Interval = TimeSpan.FromMilliseconds(3000) };
			timer.Tick += (s, a) => { timer.Stop(); this.Button_Click(null, null); };
			this.Closed += (s, a) => timer.Stop();
			timer.Start();
		}

		private void Button_Click(object sender, RoutedEventArgs e)
		{
			Logger.LogDebug(string.Format("{0}.{1}", "AutoCloseWindow", "Button_Click"), null);
			this.DialogResult = new bool?(true);
			this.Close();
		}
	}
}
