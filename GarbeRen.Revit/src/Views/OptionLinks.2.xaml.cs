/*
 * Shows the option links recorded in an lspec file and lets the user add an existing xml option
 * file, create a new one, remove a link, edit a link's options or edit its rule. Every change goes
 * through GarbeRenXml using the path in lspecFile and is followed by RefreshOptionLinks, which
 * rebuilds OptionLinkList from the file so the bound view reloads. The caller must set lspecFile
 * before refreshing or acting, because the constructor only starts with an empty list. Each
 * command property builds a new RelayCommand on every read, and each CanExecute accepts only an
 * OptionLink parameter.
 */
using Microsoft.VisualBasic.CompilerServices;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using System.Collections.ObjectModel;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace GarbeRen.Revit.Views
{
    [DesignerGenerated()]
    public partial class OptionLinks : Window
    {

        /// <summary>
        /// Path of the lspec file that every GarbeRenXml call and child dialog works against; it
        /// stays null until the caller assigns it.
        /// </summary>
        public string lspecFile;
        
        /// <summary>
        /// Registered under the name "OptionLinkList", the same name as the CLR wrapper that the
        /// XAML binds to.
        /// </summary>
        public static readonly DependencyProperty OptionLinksProperty = DependencyProperty.Register("OptionLinkList", typeof(ObservableCollection<OptionLink>), typeof(OptionLinks));
        public ObservableCollection<OptionLink> OptionLinkList
        {
            get
            {
                return (ObservableCollection<OptionLink>)GetValue(OptionLinksProperty);
            }

            set
            {
                SetValue(OptionLinksProperty, value);
            }
        }


        private void OptionLinks_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            Logger.LogDebug("OptionLinks.OptionLinks_MouseDoubleClick");

            // Only a selected OptionLink opens the editor; a double-click on any other kind of
            // tree node, or with nothing selected, does nothing.
            object item = RuntimeHelpers.GetObjectValue(((TreeView)sender).SelectedItem);
            if (item is OptionLink)
                EditOptionLinkOptions((OptionLink)item);
        }

        private void EditOptionLinkOptions(OptionLink ol)
        {
            Logger.LogDebug("OptionLinks.EditOptionLinkOptions");

            // The list is refreshed whatever the dialog returns, so it shows the file's state
            // after the edit even when no result is checked.
            var dlg = new Common.EditOptionLink(true, ol.FilePath, lspecFile);
            dlg.ShowDialog();
            RefreshOptionLinks();
        }



        private void AddOptionLink_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug("OptionLinks.AddOptionLink_Click");

            // get filename
            var dlg = new System.Windows.Forms.OpenFileDialog();
            dlg.Filter = "xml files (*.xml)|*.xml";

            if (dlg.ShowDialog() == System.Windows.Forms.DialogResult.OK)
            {
                // The chosen file is first read into an OptionLink and then appended to the lspec;
                // a cancelled dialog leaves both the file and the list untouched.
                GarbeRenXml.AddOptionLink(lspecFile, GarbeRenXml.GetOptionLink(lspecFile, dlg.FileName));
                RefreshOptionLinks();
            }
        }


        private void CreateLinkFile_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug("OptionLinks.CreateLinkFile_Click");

            // add new link file to lspec
            var dlg = new System.Windows.Forms.SaveFileDialog();
            dlg.Filter = "xml files (*.xml)|*.xml";
            dlg.Title = "New Option File";

            if (dlg.ShowDialog() == System.Windows.Forms.DialogResult.OK)
            {
                // The option file is created at the chosen path first, and the link returned for
                // it is what gets registered in the lspec.
                GarbeRenXml.AddOptionLink(lspecFile, GarbeRenXml.CreateNewOptionLinkFile(dlg.FileName));
                RefreshOptionLinks();
            }
        }


        public void RefreshOptionLinks()
        {
            Logger.LogDebug("OptionLinks.RefreshOptionLinks");

            // Assigning a new collection, rather than changing the old one, raises the
            // dependency-property change that rebinds the view; any current selection is lost.
            OptionLinkList = new ObservableCollection<OptionLink>(GarbeRenXml.GetOptionLinks(lspecFile));
        }

        public System.Windows.Input.ICommand RemoveOptionLinkCommand
        {
            get
            {
                // A fresh command instance is built each time the binding reads this property.
                return new Helpers.RelayCommand(RemoveOptionLinkCommand_Execute, RemoveOptionLinkCommand_CanExecute);
            }
        }

        private bool RemoveOptionLinkCommand_CanExecute(object obj)
        {
            if (obj is OptionLink)
                return true;
            return false;
        }

        private void RemoveOptionLinkCommand_Execute(object obj)
        {
            Logger.LogDebug("OptionLinks.RemoveOptionLinkCommand_Execute");

            // Nothing is removed unless the user answers Yes.
            if (MessageBox.Show("Remove Option Link?", "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
            {
                GarbeRenXml.DelOptionLink(lspecFile, (OptionLink)obj);
                RefreshOptionLinks();
            }
        }

        public System.Windows.Input.ICommand EditOptionLinkOptionsCommand
        {
            get
            {
                // The cast in the lambda assumes an OptionLink parameter, the same test that
                // CanExecute applies.
                return new Helpers.RelayCommand(obj => EditOptionLinkOptionsCommand_Execute((OptionLink)obj), EditOptionLinkOptionsCommand_CanExecute);
            }
        }

        private bool EditOptionLinkOptionsCommand_CanExecute(object obj)
        {
            if (obj is OptionLink)
                return true;
            return false;
        }

        private void EditOptionLinkOptionsCommand_Execute(OptionLink ol)
        {
            Logger.LogDebug("OptionLinks.EditOptionLinkOptionsCommand_Execute");

            EditOptionLinkOptions(ol);
        }

        public System.Windows.Input.ICommand EditOptionLinkRuleCommand
        {
            get
            {
                return new Helpers.RelayCommand(obj => EditOptionLinkRuleCommand_Execute((OptionLink)obj), EditOptionLinkRuleCommand_CanExecute);
            }
        }

        private bool EditOptionLinkRuleCommand_CanExecute(object obj)
        {
            if (obj is OptionLink)
                return true;
            return false;
        }

        private void EditOptionLinkRuleCommand_Execute(OptionLink ol)
        {
            Logger.LogDebug("OptionLinks.EditOptionLinkRuleCommand_Execute");

            var dlg = new Common.Views.RuleBuilder(lspecFile);
            // The link's stored rule string is parsed into an OptRule so the builder starts from
            // the current rule.
            dlg.Rule = new Common.Models.OptRule(lspecFile, ol.Rule);
            dlg.OptGroups = GarbeRenXml.GetOptGroups(lspecFile, null, null, true);
            if (dlg.ShowDialog() == true)
            {
                // The rule is written back only when the builder returns true; the same object is
                // passed as both the old and the new link to EditOptionLink.
                ol.Rule = dlg.Rule.GetRuleString();
                GarbeRen.Common.GarbeRenXml.EditOptionLink(lspecFile, ol, ol);
                RefreshOptionLinks();
            }
        }

        public OptionLinks()
        {
            InitializeComponent();
            // Starting with an empty collection gives the bindings a non-null list before the
            // first refresh.
            OptionLinkList = new ObservableCollection<OptionLink>();
            DataContext = this;
        }
    }
}
