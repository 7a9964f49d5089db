/*
 * Shows and edits the option links stored in the spec file named by lspecFile, reading and writing
 * them only through GarbeRenXml. Each change the user makes is written to the file first: adding
 * an existing XML file, creating a new one, removing a link, or editing a link's options or rule.
 * The list is then rebuilt from the file by RefreshOptionLinks, so the screen shows what was saved
 * rather than an in-memory copy. The caller must set lspecFile before any of these actions runs,
 * because the constructor leaves it unset.
 */
using System.Collections.ObjectModel;
using System.Reflection;
using System.Windows;
using System.Windows.Input;
using System.Windows.Controls;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using MessageBox = System.Windows.MessageBox;
using OpenFileDialog = System.Windows.Forms.OpenFileDialog;
using SaveFileDialog = System.Windows.Forms.SaveFileDialog;
using GarbeRen.Revit.Helpers;

namespace GarbeRen.Revit.Views
{
    /// <summary>
    /// Interaction logic for OptionLinks.xaml
    /// </summary>
    public partial class OptionLinks : Window
    {
        /// <summary>
        /// Spec file path passed to every GarbeRenXml call and to the EditOptionLink and
        /// RuleBuilder dialogs; it stays null until the caller assigns it.
        /// </summary>
        public string lspecFile;

        /// <summary>
        /// A dependency property, so replacing the whole collection in RefreshOptionLinks updates
        /// the bindings; the collection is never edited item by item.
        /// </summary>
        public ObservableCollection<OptionLink> OptionLinkItems
        {
            get { return (ObservableCollection<OptionLink>)GetValue(OptionLinksProperty); }
            set { SetValue(OptionLinksProperty, value); }
        }
        public static readonly DependencyProperty OptionLinksProperty =
            DependencyProperty.Register("OptionLinkItems", typeof(ObservableCollection<OptionLink>), typeof(OptionLinks));

        /// <summary>
        /// The tree can select items that are not option links, and those are ignored here; only an
        /// OptionLink opens the editor.
        /// </summary>
        private void OptionLinks_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            Logger.LogDebug($"{GetType().Name}.{MethodBase.GetCurrentMethod().Name}");
            var item = ((TreeView)sender).SelectedItem;
            if (item is OptionLink) {
                EditOptionLinkOptions((OptionLink)item);
            }
        }

        private void EditOptionLinkOptions(OptionLink ol)
        {
            Logger.LogDebug($"{GetType().Name}.{MethodBase.GetCurrentMethod().Name}");
            var editOptrWin = new EditOptionLink(true, ol.FilePath, lspecFile);
            // The dialog's result is not checked, so the list is reloaded even when the user
            // cancels.
            editOptrWin.ShowDialog();
            RefreshOptionLinks();
        }

        private void AddOptionLink_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{GetType().Name}.{MethodBase.GetCurrentMethod().Name}");
            OpenFileDialog openFileDlg = new OpenFileDialog();
            openFileDlg.Filter = "xml files (*.xml)|*.xml";

            // On OK, GetOptionLink builds a link from the chosen file and AddOptionLink stores it
            // in the spec file; cancelling changes nothing.
            if (openFileDlg.ShowDialog() == System.Windows.Forms.DialogResult.OK) {
                GarbeRenXml.AddOptionLink(lspecFile, GarbeRenXml.GetOptionLink(lspecFile, openFileDlg.FileName));
                RefreshOptionLinks();
            }
        }
        private void CreateLinkFile_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{GetType().Name}.{MethodBase.GetCurrentMethod().Name}");
            SaveFileDialog saveFileDlg = new SaveFileDialog();
            saveFileDlg.Filter = "xml files (*.xml)|*.xml";
            saveFileDlg.Title = "New Option File";

            if (saveFileDlg.ShowDialog() == System.Windows.Forms.DialogResult.OK) {
                // CreateNewOptionLinkFile makes the new file at the chosen path, and the link it
                // returns is then added to the spec file.
                GarbeRenXml.AddOptionLink(lspecFile, GarbeRenXml.CreateNewOptionLinkFile(saveFileDlg.FileName));
                RefreshOptionLinks();
            }
        }

        public void RefreshOptionLinks()
        {
            Logger.LogDebug($"{GetType().Name}.{MethodBase.GetCurrentMethod().Name}");
            // Rebuilds the list from the spec file instead of patching the old collection, so it
            // always matches what GarbeRenXml saved.
            OptionLinkItems = new ObservableCollection<OptionLink>(GarbeRenXml.GetOptionLinks(lspecFile));
        }

        /// <summary>
        /// Each read of this property returns a new RelayCommand; the command holds no state of its
        /// own.
        /// </summary>
        public ICommand RemoveOptionLinkCommand
        {
            get { return new RelayCommand(RemoveOptionLinkCommand_Execute, RemoveOptionLinkCommand_CanExecute); }
        }
        private bool RemoveOptionLinkCommand_CanExecute(object obj)
        {
            return (obj is OptionLink);
        }
        private void RemoveOptionLinkCommand_Execute(object obj)
        {
            Logger.LogDebug($"{GetType().Name}.{MethodBase.GetCurrentMethod().Name}");
            // The link is deleted from the spec file only after the user answers Yes.
            if (MessageBox.Show("Remove Option Link?", "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes) {
                GarbeRenXml.DelOptionLink(lspecFile, (OptionLink)obj);
                RefreshOptionLinks();
            }
        }

        public ICommand EditOptionLinkOptionsCommand
        {
            get { return new RelayCommand(_ => EditOptionLinkOptionsCommand_Execute((OptionLink)_), EditOptionLinkOptionsCommand_CanExecute); }
        }
        private bool EditOptionLinkOptionsCommand_CanExecute(object obj)
        {
            return (obj is OptionLink);
        }
        private void EditOptionLinkOptionsCommand_Execute(OptionLink ol)
        {
            Logger.LogDebug($"{GetType().Name}.{MethodBase.GetCurrentMethod().Name}");
            EditOptionLinkOptions(ol);
        }

        public ICommand EditOptionLinkRuleCommand
        {
            get { return new RelayCommand(_ => EditOptionLinkRuleCommand_Execute((OptionLink)_), EditOptionLinkRuleCommand_CanExecute); }
        }
        private bool EditOptionLinkRuleCommand_CanExecute(object obj)
        {
            return (obj is OptionLink);
        }
        private void EditOptionLinkRuleCommand_Execute(OptionLink ol)
        {
            Logger.LogDebug($"{GetType().Name}.{MethodBase.GetCurrentMethod().Name}");
            // The builder is given the link's current rule, parsed into an OptRule, and the option
            // groups read from the same spec file.
            var ruleBuilder = new Common.Views.RuleBuilder(lspecFile);
            ruleBuilder.Rule = new OptRule(lspecFile, ol.Rule);
            ruleBuilder.OptGroups = GarbeRenXml.GetOptGroups(lspecFile, null, null, true);

            if (ruleBuilder.ShowDialog() == true) {
                // The link object itself takes the rebuilt rule string, and that same instance is
                // then passed as both arguments to EditOptionLink.
                ol.Rule = ruleBuilder.Rule.GetRuleString();
                GarbeRenXml.EditOptionLink(lspecFile, ol, ol);
                RefreshOptionLinks();
            }
        }

        public OptionLinks()
        {
            InitializeComponent();
            OptionLinkItems = new ObservableCollection<OptionLink>();

            // Bindings in the XAML resolve to this window's own properties and commands.
            DataContext = this;
        }
    }
}
