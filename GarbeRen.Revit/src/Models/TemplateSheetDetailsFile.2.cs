/*
 * Holds one title block choice for a sheet template as WPF dependency properties: the title
 * block's unique id, a display name and an observable list of detail categories. With a document,
 * SetTemplateSheetName finds the name by matching TemplateSheetUniqueId against the title block
 * family symbols. The three constructors fill different parts: the id alone with an empty name,
 * the id with a name looked up in the document, or a name with a copied category list and no id.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using Autodesk.Revit.DB;
using System.Windows;

namespace GarbeRen.Revit.Models
{
    public class TemplateSheetDetailsFile : DependencyObject
    {
        #region TemplateSheet
        public string TemplateSheetName
        {
            get { return (string)GetValue(TemplateSheetNameProperty); }
            set { SetValue(TemplateSheetNameProperty, value); }
        }

        // Using a DependencyProperty as the backing store for TemplateSheet.  This enables animation, styling, binding, etc...
        public static DependencyProperty TemplateSheetNameProperty =
            DependencyProperty.Register("TemplateSheetName", typeof(string), typeof(TemplateSheetDetailsFile));

        #endregion

        #region TemplateSheetDetails
        public ObservableCollection<TemplateSheetDetailsCategory> TemplateSheetDetails
        {
            get { return (ObservableCollection<TemplateSheetDetailsCategory>)GetValue(TemplateSheetDetailsProperty); }
            set { SetValue(TemplateSheetDetailsProperty, value); }
        }

        // Using a DependencyProperty as the backing store for TemplateSheetDetails.  This enables animation, styling, binding, etc...
        public static DependencyProperty TemplateSheetDetailsProperty =
            DependencyProperty.Register("TemplateSheetDetails", typeof(ObservableCollection<TemplateSheetDetailsCategory>), typeof(TemplateSheetDetailsFile));

        #endregion

        #region TemplateSheetUniqueId
        public string TemplateSheetUniqueId
        {
            get { return (string)GetValue(TemplateSheetUniqueIdProperty); }
            set { SetValue(TemplateSheetUniqueIdProperty, value); }
        }

        // Using a DependencyProperty as the backing store for TemplateSheetUniqueId.  This enables animation, styling, binding, etc...
        public static DependencyProperty TemplateSheetUniqueIdProperty =
            DependencyProperty.Register("TemplateSheetUniqueId", typeof(string), typeof(TemplateSheetDetailsFile));

        #endregion

        /// <summary>
        /// Walks every title block from ProjectTools.GetTitleBlocks and sets the name to "Family :
        /// Type" for the symbol whose UniqueId equals TemplateSheetUniqueId. For example, family
        /// "Sheet A1" with type "Landscape" gives "Sheet A1 : Landscape". The loop does not stop at
        /// a match, so with several matches the last one wins. With no match the current name is
        /// left as it was.
        /// </summary>
        public void SetTemplateSheetName(Document doc) 
        {
            Logger.LogDebug(string.Format("{0}.{1}", "TemplateSheetDetailsFile", "SetTemplateSheetName"), null);
            
            foreach (FamilySymbol fs in ProjectTools.GetTitleBlocks(doc)) {
                if (fs.UniqueId == TemplateSheetUniqueId) TemplateSheetName = fs.FamilyName + " : " + fs.Name;
            }
        }
        public TemplateSheetDetailsFile(string uniqueId)
        {
            TemplateSheetUniqueId = uniqueId;
            TemplateSheetName = "";
            TemplateSheetDetails = new ObservableCollection<TemplateSheetDetailsCategory>();
        }
        /// <summary>
        /// TemplateSheetUniqueId must be set before SetTemplateSheetName, because the match reads
        /// it. If no title block matches, the name stays at its registered default of null rather
        /// than "".
        /// </summary>
        public TemplateSheetDetailsFile(Document doc, string uniqueId)
        {
            TemplateSheetUniqueId = uniqueId;
            SetTemplateSheetName(doc);
            TemplateSheetDetails = new ObservableCollection<TemplateSheetDetailsCategory>();
        }
        /// <summary>
        /// The items of _cats are copied into a new collection, so later changes to the list are
        /// not seen here. TemplateSheetUniqueId is not set and stays null.
        /// </summary>
        public TemplateSheetDetailsFile(string _name, List<TemplateSheetDetailsCategory> _cats)
        {
            TemplateSheetName = _name;
            TemplateSheetDetails = new ObservableCollection<TemplateSheetDetailsCategory>(_cats);
        }
    }
}
