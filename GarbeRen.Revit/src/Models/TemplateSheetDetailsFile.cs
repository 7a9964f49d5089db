/*
 * Holds one title block's detail data for WPF binding: its unique id, a display name and an
 * ordered collection of detail categories. The name is worked out by scanning the title blocks in
 * a Revit document and taking the one whose unique id matches. Of the three constructors, only the
 * document-taking one resolves the name. The name-and-categories one never sets the unique id, so
 * it stays at the property's default of null.
 */
using Autodesk.Revit.DB;
using System.Windows;
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace GarbeRen.Revit.Models
{
    public class TemplateSheetDetailsFile : DependencyObject
    {
        public string TemplateSheetName
        {
            get { return (string)GetValue( TemplateSheetNameProperty ); }
            set { SetValue(TemplateSheetNameProperty, value); }
        }
        public static DependencyProperty TemplateSheetNameProperty =
            DependencyProperty.Register( nameof( TemplateSheetName ), typeof( string ), typeof( TemplateSheetDetailsFile ) );

        public ObservableCollection<TemplateSheetDetailsCategory> TemplateSheetDetails
        {
            get { return (ObservableCollection<TemplateSheetDetailsCategory>)GetValue( TemplateSheetDetailsProperty ); }
            set { SetValue( TemplateSheetDetailsProperty, value ); }
        }

        public static DependencyProperty TemplateSheetDetailsProperty =
            DependencyProperty.Register( nameof( TemplateSheetDetails ), typeof( ObservableCollection<TemplateSheetDetailsCategory> ), typeof( TemplateSheetDetailsFile ) );

        public string TemplateSheetUniqueId
        {
            get { return (string)GetValue(TemplateSheetUniqueIdProperty); }
            set { SetValue(TemplateSheetUniqueIdProperty, value); }
        }
        public static DependencyProperty TemplateSheetUniqueIdProperty =
            DependencyProperty.Register(nameof(TemplateSheetUniqueId), typeof(string), typeof(TemplateSheetDetailsFile));

        /// <summary>
        /// Walks every title block symbol from ProjectTools.GetTitleBlocks and builds the name as
        /// "FamilyName : Name". For example, family "A1 Sheet" with type "Landscape" gives "A1
        /// Sheet : Landscape". The loop does not break, so if several symbols match, the last one
        /// wins. With no match the name is left unchanged.
        /// </summary>
        public void SetTemplateSheetName(Document doc)
        {
            Logger.LogDebug($"{nameof(TemplateSheetDetailsFile)}.{nameof(SetTemplateSheetName)}");
            foreach (FamilySymbol templateSheet in ProjectTools.GetTitleBlocks(doc))
            {
                if (templateSheet.UniqueId == TemplateSheetUniqueId)
                    TemplateSheetName = templateSheet.FamilyName + " : " + templateSheet.Name;
            }
        }

        public TemplateSheetDetailsFile(string uniqueId)
        {
            TemplateSheetUniqueId = uniqueId;
            TemplateSheetName = "";
            TemplateSheetDetails = new ObservableCollection<TemplateSheetDetailsCategory>();
        }
        /// <summary>
        /// TemplateSheetUniqueId must be assigned before SetTemplateSheetName runs, because the
        /// lookup compares against it. If nothing matches, TemplateSheetName keeps its default of
        /// null rather than "".
        /// </summary>
        public TemplateSheetDetailsFile(Document doc, string uniqueId)
        {
            TemplateSheetUniqueId = uniqueId;
            SetTemplateSheetName(doc);
            TemplateSheetDetails = new ObservableCollection<TemplateSheetDetailsCategory>();
        }

        /// <summary>
        /// The ObservableCollection constructor copies the list's items, so later additions to
        /// _cats do not show up in TemplateSheetDetails.
        /// </summary>
        public TemplateSheetDetailsFile(string _name, List<TemplateSheetDetailsCategory> _cats)
        {
            TemplateSheetName = _name;
            TemplateSheetDetails = new ObservableCollection<TemplateSheetDetailsCategory>(_cats);
        }
    }
}
