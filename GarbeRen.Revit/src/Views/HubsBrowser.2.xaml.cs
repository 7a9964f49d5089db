/*
 * Turns the selection in a tree of hubs, projects, folders and items into properties on the bound
 * view model. Each selection change sets whichever of SelHub, SelProject, SelFolder or SelItem
 * matches the node's type, and a double-click asks the view model to load child items.
 */
using System.Collections.Generic;
using System.Windows;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.AutoDesk_Platform_Services.Models;
using System.Windows.Input;
using GarbeRen.Revit.ViewModels;

namespace GarbeRen.Revit.Views
{
    /// <summary>
    /// Interaction logic for HubsBrowser.xaml
    /// </summary>
    public partial class HubsBrowser : Window
    {
        /// <summary>
        /// Collects every folder node the user selects, in order, repeats included, and is passed
        /// on to the view model.
        /// </summary>
        public List<APSFolder> ListOfFolders;
        private void TreeView_OnSelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
        {
            Logger.LogDebug($"{nameof(HubsBrowser)}.{nameof(TreeView_OnSelectedItemChanged)}");

            var vm = (HubsBrowserViewModel)DataContext;
            // SelItem and SelFolder are updated only for nodes of this type; otherwise they keep
            // their previous values.
            if (e.NewValue is IHubsBrowserItem)
            {
                if (e.NewValue is APSItem)
                    vm.SelItem = (APSItem)e.NewValue;
                else
                {
                    vm.SelItem = null;
                }
                if (e.NewValue is APSFolder apsFolder)
                {
                    vm.SelFolder = (APSFolder)e.NewValue;                                        
                    ListOfFolders.Add(vm.SelFolder);
                    vm.SelFolders = ListOfFolders;                                        
                } else
                {
                    vm.SelFolder = null;
                }
            }
            // Project and hub are checked for every node, so choosing a folder clears both.
            if (e.NewValue is APSProject)
                vm.SelProject = (APSProject)e.NewValue;
            else
            {
                vm.SelProject = null;
            }
            if (e.NewValue is APSHub)
                vm.SelHub = (APSHub)e.NewValue;
            else
            {
                vm.SelHub = null;
            }
        }
        private void TreeView_DoubleClick(object sender, MouseButtonEventArgs e)
        {
            Logger.LogDebug($"{nameof(HubsBrowser)}.{nameof(TreeView_DoubleClick)}");

            var vm = (HubsBrowserViewModel)DataContext;
            // The command gets null; the clicked node is not passed to it.
            vm.GetSubItemsCommand.Execute(null);
        }
        public HubsBrowser(HubsBrowserViewModel viewModel)
        {
            // Created before InitializeComponent so the list exists before any tree event can
            // fire.
            ListOfFolders = new List<APSFolder>();
            InitializeComponent();
            DataContext = viewModel;
        }

    }
}
