/*
 * A browser window whose tree lists hubs, projects, folders and items. Whenever the tree selection
 * changes, the chosen node is passed to HubsBrowserViewModel as the typed selection that matches
 * its kind. A double-click runs the view model's GetSubItemsCommand, which works on whatever
 * selection the last change stored.
 */
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using GarbeRen.Revit.AutoDesk_Platform_Services.Models;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.ViewModels;
using Folder = GarbeRen.Revit.AutoDesk_Platform_Services.Models.APSFolder;

namespace GarbeRen.Revit.Views
{
    /// <summary>
    /// Interaction logic for HubsBrowser.xaml
    /// </summary>
    public partial class HubsBrowser : Window
    {
        /// <summary>
        /// Collects every folder selected while the window is open and is never cleared here, so
        /// choosing the same folder twice adds it twice; the view model receives this same list
        /// instance.
        /// </summary>
        public List<Folder> ListOfFolders;
        public HubsBrowser(HubsBrowserViewModel viewModel)
        {
            ListOfFolders = new List<Folder>();
            InitializeComponent();
            DataContext = viewModel;
        }
        /// <summary>
        /// SelItem and SelFolder change only when the new node implements IHubsBrowserItem,
        /// otherwise they keep their last values. SelProject and SelHub are reset on every change,
        /// so selecting a project sets SelProject and clears SelHub.
        /// </summary>
        private void TreeView_OnSelectedItemChanged(object sender,
            RoutedPropertyChangedEventArgs<object> e)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(HubsBrowser), nameof(TreeView_OnSelectedItemChanged)), null);

            var context = (HubsBrowserViewModel)DataContext;

            if (e.NewValue is IHubsBrowserItem)
            {
                if (e.NewValue is APSItem)
                {
                    context.SelItem = e.NewValue as APSItem;
                }
                else
                {
                    context.SelItem = null;
                }

                if (e.NewValue is Folder)
                {
                    context.SelFolder = e.NewValue as APSFolder;
                    ListOfFolders.Add(context.SelFolder);
                    context.SelFolders = ListOfFolders;
                }
                else
                {
                    context.SelFolder = null;
                }
            }

            if (e.NewValue is APSProject)
            {
                context.SelProject = e.NewValue as APSProject;
            }
            else
            {
                context.SelProject = null;
            }

            if (e.NewValue is APSHub)
            {
                context.SelHub = e.NewValue as APSHub;
            }
            else
            {
                context.SelHub = null;
            }
        }

        private void TreeView_DoubleClick(object sender, MouseButtonEventArgs e)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(HubsBrowser), nameof(TreeView_DoubleClick)), null);

            var context = (HubsBrowserViewModel)this.DataContext;
            // Runs with a null parameter, so the command relies on the selections already stored
            // in the view model.
            context.GetSubItemsCommand.Execute(null);
        }
    }
}
