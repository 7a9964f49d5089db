/*
 * Builds the summary for the review and submit step, turning the job settings held in
 * GeneralTabViewModelData into display strings and keeping a row of review tabs in step with a
 * selected tab. The summary properties are computed on every read and raise no change notice of
 * their own, so UpdatePropertyChanged must be called after the general settings change. Selecting
 * a tab, whether through SelectTabCommand, the hamburger context menu or a direct set, runs
 * OnSelectedTabChanged. That callback marks the chosen tab, rebuilds each review tab's list of
 * selected options from its unit tab's option groups, and then scrolls the tab row so the chosen
 * tab is in view.
 */
using GarbeRen.Common.Models;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Views;
using ReviewTabContent = GarbeRen.Common.Views.ReviewTabContent;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;

namespace GarbeRen.Revit.ViewModels
{
    /// <summary>
    /// This class is to set the data in Review and submit tab 
    /// </summary>
    public class ReviewSubmitTabViewModel : DependencyObject, INotifyPropertyChanged
    {
        /// <summary>
        /// The registered default is one collection object created when the property is registered,
        /// and it is returned until Tabs is set.
        /// </summary>
        public static readonly DependencyProperty TabsProperty = DependencyProperty.Register("Tabs", typeof(ObservableCollection<TabViewModel>), typeof(ReviewSubmitTabViewModel), new PropertyMetadata(new ObservableCollection<TabViewModel>()));

        /// <summary>
        /// OnSelectedTabChanged runs only when the stored value actually changes, so setting the
        /// same tab again does not rebuild the option lists.
        /// </summary>
        public static readonly DependencyProperty SelectedTabProperty = DependencyProperty.Register("SelectedTab", typeof(TabViewModel), typeof(ReviewSubmitTabViewModel), new PropertyMetadata(null, OnSelectedTabChanged));

        /// <summary>
        /// Horizontal offset of the tab header row, in device-independent units. It is written by
        /// UpdateScrollPosition.
        /// </summary>
        public static readonly DependencyProperty ScrollOffsetProperty = DependencyProperty.Register("ScrollOffset", typeof(double), typeof(ReviewSubmitTabViewModel), new PropertyMetadata(0.0));

        public static readonly DependencyProperty GeneralTabViewModelDataProperty = DependencyProperty.Register("GeneralTabViewModelData", typeof(GeneralTabViewModel), typeof(ReviewSubmitTabViewModel));

        /// <summary>
        /// Declared but not read; the scroll maths in UpdateScrollPosition uses its own fixed tab
        /// width.
        /// </summary>
        private const double ScrollStep = 50;

        public ObservableCollection<TabViewModel> Tabs
        {
            get
            {
                return (ObservableCollection<TabViewModel>)(object)GetValue(TabsProperty);
            }

            set
            {
                SetValue(TabsProperty, value);
            }
        }

        public TabViewModel SelectedTab
        {
            get
            {
                return (TabViewModel)(object)GetValue(SelectedTabProperty);
            }

            set
            {
                SetValue(SelectedTabProperty, value);
            }
        }

        public double ScrollOffset
        {
            get
            {
                return Conversions.ToDouble(GetValue(ScrollOffsetProperty));
            }

            set
            {
                SetValue(ScrollOffsetProperty, value);
            }
        }

        /// <summary>
        /// Source of every summary string below, so it must be set before any of them is read.
        /// </summary>
        public GeneralTabViewModel GeneralTabViewModelData
        {
            get
            {
                return (GeneralTabViewModel)GetValue(GeneralTabViewModelDataProperty);
            }

            set
            {
                SetValue(GeneralTabViewModelDataProperty, value);
            }
        }

        /// <summary>
        /// Shows the assembly template as the source folder, or "None" when it is null or empty.
        /// </summary>
        public string SourceFolder
        {
            get
            {
                return Conversions.ToString(Interaction.IIf(string.IsNullOrEmpty(GeneralTabViewModelData.AssemblyTemplate), "None", GeneralTabViewModelData.AssemblyTemplate));
            }
        }

        public string JobName
        {
            get
            {
                return Conversions.ToString(Interaction.IIf(string.IsNullOrEmpty(GeneralTabViewModelData.JobName), "None", GeneralTabViewModelData.JobName));
            }
        }

        public string JobFolder
        {
            get
            {
                return Conversions.ToString(Interaction.IIf(string.IsNullOrEmpty(GeneralTabViewModelData.JobLocation), "None", GeneralTabViewModelData.JobLocation));
            }
        }

        public string OutputFolder
        {
            get
            {
                return Conversions.ToString(Interaction.IIf(string.IsNullOrEmpty(GeneralTabViewModelData.OutputLocation), "None", GeneralTabViewModelData.OutputLocation));
            }
        }

        public string EmailRecipient
        {
            get
            {
                return Conversions.ToString(Interaction.IIf(string.IsNullOrEmpty(GeneralTabViewModelData.EmailRecipient), "None", GeneralTabViewModelData.EmailRecipient));
            }
        }

        /// <summary>
        /// Maps the IsSolveOnLspRemote flag to "Yes" or "No".
        /// </summary>
        public string IsSolveOnGarberenRemote
        {
            get
            {
                if(GeneralTabViewModelData.IsSolveOnLspRemote)
                    return "Yes";
                else
                    return "No";
            }
        }

        /// <summary>
        /// Joins the chosen export kinds in a fixed order, putting a comma only after an earlier
        /// entry. For example, with IFC and cloud upload on and the others off, the result is "IFC,
        /// Cloud Model". With none on, it is "None".
        /// </summary>
        public string ExportFiles
        {
            get
            {
                string value = string.Empty;
                if(GeneralTabViewModelData.IsFBX)
                    value += "FBX";
                if(GeneralTabViewModelData.IsIFC)
                    value = Conversions.ToString(Operators.ConcatenateObject(Operators.ConcatenateObject(value, Interaction.IIf(string.IsNullOrEmpty(value), "", ", ")), "IFC"));
                if(GeneralTabViewModelData.IsConnect)
                    value = Conversions.ToString(Operators.ConcatenateObject(Operators.ConcatenateObject(value, Interaction.IIf(string.IsNullOrEmpty(value), "", ", ")), "Connect"));
                if(GeneralTabViewModelData.IsUploadToCloud)
                    value = Conversions.ToString(Operators.ConcatenateObject(Operators.ConcatenateObject(value, Interaction.IIf(string.IsNullOrEmpty(value), "", ", ")), "Cloud Model"));
                return Conversions.ToString(Interaction.IIf(string.IsNullOrEmpty(value), "None", value));
            }
        }

        public string IsMirrorProject
        {
            get
            {
                if(GeneralTabViewModelData.IsMirrorProject)
                    return "Yes";
                else
                    return "No";
            }
        }

        /// <summary>
        /// Always "No"; it reads no setting.
        /// </summary>
        public string IsCollectDetails
        {
            get
            {
                return "No";
            }
        }

        public string OutputName
        {
            get
            {
                return Conversions.ToString(Interaction.IIf(string.IsNullOrEmpty(GeneralTabViewModelData.OutputName), "None", GeneralTabViewModelData.OutputName));
            }
        }

        /// <summary>
        /// Uses the same join as ExportFiles; for example, DWFx and PDF on gives "DWFx, PDF".
        /// </summary>
        public string Format
        {
            get
            {
                string value = string.Empty;
                if(GeneralTabViewModelData.IsDWF)
                    value += "DWF";
                if(GeneralTabViewModelData.IsDWFx)
                    value = Conversions.ToString(Operators.ConcatenateObject(Operators.ConcatenateObject(value, Interaction.IIf(string.IsNullOrEmpty(value), "", ", ")), "DWFx"));
                if(GeneralTabViewModelData.IsPDF)
                    value = Conversions.ToString(Operators.ConcatenateObject(Operators.ConcatenateObject(value, Interaction.IIf(string.IsNullOrEmpty(value), "", ", ")), "PDF"));
                return Conversions.ToString(Interaction.IIf(string.IsNullOrEmpty(value), "None", value));
            }
        }

        public string IsJobPriorityHigh
        {
            get
            {
                if(GeneralTabViewModelData.IsJobPriorityHigh)
                    return "Yes";
                else
                    return "No";
            }
        }

        /// <summary>
        /// Runs as the SelectedTab change callback, so it fires for every assignment, including
        /// those from the menu and SelectTabCommand.
        /// </summary>
        private static void OnSelectedTabChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(ReviewSubmitTabViewModel)}.{nameof(OnSelectedTabChanged)}");

            if(d is ReviewSubmitTabViewModel viewModel)
            {
                for (var i = 0; i < viewModel.Tabs.Count; i++)
                {
                    // Exactly the tab equal to SelectedTab is marked selected; when SelectedTab is
                    // null, every tab is cleared.
                    viewModel.Tabs[i].IsSelected = viewModel.Tabs[i] == viewModel.SelectedTab;
                    // A hard cast, so each tab's Content is expected to be a ReviewTabContent.
                    // Only a null DataContext is skipped.
                    var reviewTabViewModel = (ReviewTabContent)viewModel.Tabs[i].Content;
                    var reviewTabViewModelDataContext = (ReviewTabViewModel)reviewTabViewModel.DataContext;
                    if(reviewTabViewModelDataContext == null)
                        continue;
                    // A new collection replaces the old one instead of clearing it, so bindings to
                    // SelectedOptions pick up a fresh value. This rebuild happens for every tab,
                    // not only the selected one.
                    reviewTabViewModelDataContext.SelectedOptions = new ObservableCollection<OptSel>();
                    if(reviewTabViewModelDataContext.UnitTabViewModelData.SelOptsControl != null)
                    {
                        var optGroups = reviewTabViewModelDataContext.UnitTabViewModelData.SelOptsControl.OptGroups;
                        foreach(var optGroup in optGroups)
                        {
                            foreach(var opt in optGroup.OptSels)
                            {
                                if(opt.IsSelected)
                                    reviewTabViewModelDataContext.SelectedOptions.Add(opt);
                            }
                        }
                    }
                }
                // Scrolls after all tabs are refreshed, using the new SelectedTab.
                viewModel.UpdateScrollPosition();
            }
        }

        /// <summary>
        /// Keeps the selected tab inside a 400-wide viewport, assuming each tab is 100 wide. For
        /// example, with index 5 and offset 0, the position is 500, and 600 &gt; 400 sets the
        /// offset to 200. Moving back to index 1 then gives 100 &lt; 200, so the offset becomes
        /// 100. A tab already in view leaves the offset unchanged.
        /// </summary>
        public void UpdateScrollPosition()
        {
            Logger.LogDebug($"{nameof(ReviewSubmitTabViewModel)}.{nameof(UpdateScrollPosition)}");

            if(SelectedTab == null)
                return;
            var index = Tabs.IndexOf(SelectedTab);
            var tabWidth = 100.0;
            var position = index * tabWidth;
            var viewportWidth = 400.0;
            if(position < ScrollOffset)
                ScrollOffset = position;
            else if(position + tabWidth > ScrollOffset + viewportWidth)
                ScrollOffset = position + tabWidth - viewportWidth;
        }

        /// <summary>
        /// Each read creates a new RelayCommand; the command holds no state of its own.
        /// </summary>
        public ICommand ShowHamburgerMenuCommand
        {
            get
            {
                return new RelayCommand(a0 => ShowHamburgerMenuCommand_Execute());
            }
        }

        public ICommand SelectTabCommand
        {
            get
            {
                return new RelayCommand(SelectTabCommand_Execute);
            }
        }

        private void SelectTabCommand_Execute(object para)
        {
            Logger.LogDebug($"{nameof(ReviewSubmitTabViewModel)}.{nameof(SelectTabCommand_Execute)}");

            // A parameter that is not a TabViewModel sets SelectedTab to null, which clears every
            // tab's selection.
            SelectedTab = para as TabViewModel;
        }

        /// <summary>
        /// Builds a new context menu listing every tab, with the current one checked, each time the
        /// command runs.
        /// </summary>
        private void ShowHamburgerMenuCommand_Execute()
        {
            Logger.LogDebug($"{nameof(ReviewSubmitTabViewModel)}.{nameof(ShowHamburgerMenuCommand_Execute)}");

            var menu = new ContextMenu();
            foreach(var tab in Tabs)
            {
                var item = new MenuItem
                {
                    Header = tab.Header,
                    IsCheckable = true,
                    IsChecked = (tab == SelectedTab)

                };
                item.Click += (s, ev) =>
                {
                    // Goes through the SelectedTab setter, so the change callback refreshes the
                    // options and the scroll position.
                    SelectedTab = tab;
                };
                menu.Items.Add(item);
            }

            // Takes the first open MultifamilySolveDialog window and anchors the menu on the
            // control named "ReviewHamburgerMenu" inside the content of the last item in its tab
            // header panel.
            var appWindow = Application.Current.Windows.OfType<MultifamilySolveDialog>().FirstOrDefault();
            var panel = appWindow.TabHeaderPanel;
            var content = (UserControl)((TabViewModel)panel.Items[panel.Items.Count - 1]).Content;
            // If that content is null, the menu is built but never opened.
            if(content != null)
            {
                menu.PlacementTarget = (UIElement)content.FindName("ReviewHamburgerMenu");
                menu.Placement = PlacementMode.Bottom;
                menu.IsOpen = true;
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;
        public void RaisePropertyChanged(string propertyName)
        {
            // Copying the handler to a local first means a subscriber removed between the null
            // check and the call cannot cause a null invocation.
            var __PropertyChanged = PropertyChanged;
            if(__PropertyChanged != null)
                __PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
        }

        /// <summary>
        /// Must be called after GeneralTabViewModelData changes, because the summary getters above
        /// compute their values and would otherwise show stale text.
        /// </summary>
        internal void UpdatePropertyChanged()
        {
            RaisePropertyChanged("SourceFolder");
            RaisePropertyChanged("JobName");
            RaisePropertyChanged("JobFolder");
            RaisePropertyChanged("OutputFolder");
            RaisePropertyChanged("OutputName");
            RaisePropertyChanged("EmailRecipient");
            RaisePropertyChanged("IsSolveOnGarberenRemote");
            RaisePropertyChanged("ExportFiles");
            RaisePropertyChanged("IsMirrorProject");
            RaisePropertyChanged("IsCollectDetails");
            RaisePropertyChanged("Format");
            RaisePropertyChanged("IsJobPriorityHigh");

            // Only the first tab's option list is refreshed here, and Tabs must hold at least one
            // tab. Unlike the change callback, the soft cast and null checks let it return quietly
            // when the content or unit data is missing.
            var firstTabContent = Tabs[0].Content as ReviewTabContent;
            var reviewTabViewModelFirst = (ReviewTabViewModel)firstTabContent?.DataContext;
            if(reviewTabViewModelFirst == null)
                return;
            if(reviewTabViewModelFirst.UnitTabViewModelData?.SelOptsControl == null)
                return;
            reviewTabViewModelFirst.SelectedOptions = new ObservableCollection<OptSel>();
            var optGroups = reviewTabViewModelFirst.UnitTabViewModelData.SelOptsControl.OptGroups;
            foreach(var optGroup in optGroups)
            {
                foreach(var opt in optGroup.OptSels)
                {
                    if(opt.IsSelected)
                        reviewTabViewModelFirst.SelectedOptions.Add(opt);
                }
            }
        }
    }
}
