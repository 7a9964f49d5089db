#pragma warning disable CS1591

namespace GarbeRen.Revit.Views {
    using System;
    using System.Diagnostics;
    using System.Windows;
    using System.Windows.Automation;
    using System.Windows.Controls;
    using System.Windows.Controls.Primitives;
    using System.Windows.Ink;
    using System.Windows.Markup;
    using System.Windows.Media.Animation;
    
    
    /// <summary>
    /// MasterSetSettings
    /// </summary>
    public partial class MasterSetSettings : System.Windows.Window, System.Windows.Markup.IComponentConnector, System.Windows.Markup.IStyleConnector {
        
        
        #line 326 "..\..\..\Views\MasterSetSettings.xaml"
        internal System.Windows.Controls.DataGrid dgOptSets;
        
        #line default
        #line hidden
        
        private bool _contentLoaded;
        
        /// <summary>
        /// InitializeComponent
        /// </summary>
        [System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "10.0.7.0")]
        public void InitializeComponent() {
            if (_contentLoaded) {
                return;
            }
            _contentLoaded = true;
            System.Uri resourceLocater = new System.Uri("/GarbeRen.Revit;V27.1.2.0;component/views/mastersetsettings.xaml", System.UriKind.Relative);
            
            #line 1 "..\..\..\Views\MasterSetSettings.xaml"
            System.Windows.Application.LoadComponent(this, resourceLocater);
            
            #line default
            #line hidden
        }
        
        [System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "10.0.7.0")]
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)]
        void System.Windows.Markup.IComponentConnector.Connect(int connectionId, object target) {
            switch (connectionId)
            {
            case 1:
            this.Closed += new System.EventHandler(this.Window_Closed);
            
            #line default
            #line hidden
            return;
            case 2:
            
            #line 149 "..\..\..\Views\MasterSetSettings.xaml"
            ((System.Windows.Controls.MenuItem)(target)).Click += new System.Windows.RoutedEventHandler(this.CheckAllExportViews_Click);
            
            #line default
            #line hidden
            return;
            case 3:
            
            #line 150 "..\..\..\Views\MasterSetSettings.xaml"
            ((System.Windows.Controls.MenuItem)(target)).Click += new System.Windows.RoutedEventHandler(this.UncheckAllExportViews_Click);
            
            #line default
            #line hidden
            return;
            case 6:
            
            #line 220 "..\..\..\Views\MasterSetSettings.xaml"
            ((System.Windows.Controls.Primitives.ToggleButton)(target)).Checked += new System.Windows.RoutedEventHandler(this.CheckSheetsByElementChecked);
            
            #line default
            #line hidden
            
            #line 220 "..\..\..\Views\MasterSetSettings.xaml"
            ((System.Windows.Controls.Primitives.ToggleButton)(target)).Unchecked += new System.Windows.RoutedEventHandler(this.CheckSheetsByElementChecked);
            
            #line default
            #line hidden
            return;
            case 7:
            
            #line 221 "..\..\..\Views\MasterSetSettings.xaml"
            ((System.Windows.Controls.Primitives.ToggleButton)(target)).Checked += new System.Windows.RoutedEventHandler(this.CheckFlattenedSheetsChecked);
            
            #line default
            #line hidden
            
            #line 221 "..\..\..\Views\MasterSetSettings.xaml"
            ((System.Windows.Controls.Primitives.ToggleButton)(target)).Unchecked += new System.Windows.RoutedEventHandler(this.CheckFlattenedSheetsChecked);
            
            #line default
            #line hidden
            return;
            case 8:
            this.dgOptSets = ((System.Windows.Controls.DataGrid)(target));
            
            #line 326 "..\..\..\Views\MasterSetSettings.xaml"
            this.dgOptSets.SelectedCellsChanged += new System.Windows.Controls.SelectedCellsChangedEventHandler(this.dgOptSets_SelectedCellsChanged);
            
            #line default
            #line hidden
            return;
            case 9:
            
            #line 369 "..\..\..\Views\MasterSetSettings.xaml"
            ((System.Windows.Controls.Primitives.ButtonBase)(target)).Click += new System.Windows.RoutedEventHandler(this.AddMasterSetViewMap_Click);
            
            #line default
            #line hidden
            return;
            case 10:
            
            #line 510 "..\..\..\Views\MasterSetSettings.xaml"
            ((System.Windows.Controls.Primitives.ButtonBase)(target)).Click += new System.Windows.RoutedEventHandler(this.Ok_Click);
            
            #line default
            #line hidden
            return;
            case 11:
            
            #line 512 "..\..\..\Views\MasterSetSettings.xaml"
            ((System.Windows.Controls.Primitives.ButtonBase)(target)).Click += new System.Windows.RoutedEventHandler(this.Cancel_Click);
            
            #line default
            #line hidden
            return;
            }
            this._contentLoaded = true;
        }
        
        [System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "10.0.7.0")]
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)]
        void System.Windows.Markup.IStyleConnector.Connect(int connectionId, object target) {
            switch (connectionId)
            {
            case 4:
            
            #line 315 "..\..\..\Views\MasterSetSettings.xaml"
            ((System.Windows.Controls.Primitives.ButtonBase)(target)).Click += new System.Windows.RoutedEventHandler(this.ExportViewGroup_Click);
            
            #line default
            #line hidden
            break;
            case 5:
            
            #line 416 "..\..\..\Views\MasterSetSettings.xaml"
            ((System.Windows.Controls.Primitives.ButtonBase)(target)).Click += new System.Windows.RoutedEventHandler(this.ExportView_Click);
            
            #line default
            #line hidden
            break;
            }
        }
    }
}

#pragma warning restore CS1591
