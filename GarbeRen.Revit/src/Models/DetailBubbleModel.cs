using Autodesk.Revit.DB;
using System.Windows;

namespace GarbeRen.Revit.Models
{
    /// <summary>
    /// One detail bubble (a generic annotation carrying the DetailID, SheetNumber and ViewPortNumber
    /// parameters) for binding in the detail browser and the association review trees.
    /// </summary>
    public class DetailBubbleModel : DependencyObject
    {
        public static DependencyProperty AnnoSymProperty = DependencyProperty.Register("AnnoSym", typeof(AnnotationSymbol), typeof(DetailBubbleModel));
        public AnnotationSymbol AnnoSym
        {
            get { return (AnnotationSymbol)GetValue(AnnoSymProperty); }
            set { SetValue(AnnoSymProperty, value); }
        }

        /// <summary>
        /// The view the bubble is placed in; null when the owner view cannot be found.
        /// </summary>
        public static DependencyProperty AnnoSymOwnerViewProperty = DependencyProperty.Register("AnnoSymOwnerView", typeof(ViewModel), typeof(DetailBubbleModel));
        public ViewModel AnnoSymOwnerView
        {
            get { return (ViewModel)GetValue(AnnoSymOwnerViewProperty); }
            set { SetValue(AnnoSymOwnerViewProperty, value); }
        }

        public static DependencyProperty DetailIdProperty = DependencyProperty.Register("DetailId", typeof(string), typeof(DetailBubbleModel));
        public string DetailId
        {
            get { return (string)GetValue(DetailIdProperty); }
            set { SetValue(DetailIdProperty, value); }
        }

        public static DependencyProperty IsExpandedProperty = DependencyProperty.Register("IsExpanded", typeof(bool), typeof(DetailBubbleModel));
        public bool IsExpanded
        {
            get { return (bool)GetValue(IsExpandedProperty); }
            set { SetValue(IsExpandedProperty, value); }
        }

        public static DependencyProperty IsMatchedSearchProperty = DependencyProperty.Register("IsMatchedSearch", typeof(bool), typeof(DetailBubbleModel));
        public bool IsMatchedSearch
        {
            get { return (bool)GetValue(IsMatchedSearchProperty); }
            set { SetValue(IsMatchedSearchProperty, value); }
        }

        public static DependencyProperty IsSelectedProperty = DependencyProperty.Register("IsSelected", typeof(bool), typeof(DetailBubbleModel));
        public bool IsSelected
        {
            get { return (bool)GetValue(IsSelectedProperty); }
            set { SetValue(IsSelectedProperty, value); }
        }

        /// <summary>
        /// doc is the document that holds the bubble (its owner view is looked up there); without
        /// one the bubble has no owner view. A bubble without the DetailID parameter gets an empty DetailId.
        /// </summary>
        public DetailBubbleModel(Document doc, AnnotationSymbol ans)
        {
            AnnoSym = ans;
            DetailId = ans.LookupParameter(DetailSettingTools.ParameterNameOfDetailId)?.AsValueString() ?? "";
            if (doc?.GetElement(ans.OwnerViewId) is View ownerView)
                AnnoSymOwnerView = new ViewModel(ownerView);
            IsExpanded = true;
            IsMatchedSearch = true;
        }
    }
}
