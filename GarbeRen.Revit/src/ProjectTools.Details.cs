using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows;
using Autodesk.Revit.DB;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Lookups the detail settings and detail commands make in a model: the linked reference
    /// project, the sort values of views and sheets, the title blocks and viewport types, the
    /// values a template sheet starts with, and the add-in's own families.
    /// </summary>
    public sealed partial class ProjectTools
    {
        /// <summary>
        /// The document of a Revit link as loaded in doc: the link document of the first placed
        /// instance of the link's type. Null when the link is not given, not placed or not loaded.
        /// </summary>
        public static Document GetDocumentFromRevitLink(Document doc, RevitLinkModel revitLink)
        {
            Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(GetDocumentFromRevitLink)}");
            if (doc == null || revitLink?.RevitLinkType == null)
                return null;

            ElementId linkTypeId = revitLink.RevitLinkType.Id;
            return new FilteredElementCollector(doc)
                .OfClass(typeof(RevitLinkInstance))
                .Cast<RevitLinkInstance>()
                .Where(instance => instance.GetTypeId() == linkTypeId)
                .Select(instance => instance.GetLinkDocument())
                .FirstOrDefault(linkDoc => linkDoc != null);
        }

        /// <summary>The view or sheet parameter that holds a sort value.</summary>
        private static string SortParameterName(SortType sortType)
        {
            switch (sortType)
            {
                case SortType.ViewSort: return "View Sort";
                case SortType.ViewSubsort: return "View Subsort";
                case SortType.SheetSort: return "Sheet Sort";
                default: return "Sheet Subsort";
            }
        }

        /// <summary>The sort value a view carries (empty when it has none).</summary>
        public static string GetSortOfViewBySortType(Element view, SortType sortType)
        {
            Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(GetSortOfViewBySortType)}");
            Parameter param = view?.LookupParameter(SortParameterName(sortType));
            return param?.AsString() ?? "";
        }

        /// <summary>
        /// The distinct, non-empty sort values in use, in order: over the sheets for the sheet
        /// sorts, over the other views (templates left out) for the view sorts.
        /// </summary>
        public static List<string> GetSortsBySortType(Document doc, SortType sortType)
        {
            Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(GetSortsBySortType)}");
            bool sheets = sortType == SortType.SheetSort || sortType == SortType.SheetSubsort;
            return new FilteredElementCollector(doc)
                .OfClass(typeof(View))
                .Cast<View>()
                .Where(view => !view.IsTemplate && (view is ViewSheet) == sheets)
                .Select(view => GetSortOfViewBySortType(view, sortType))
                .Where(sort => !string.IsNullOrEmpty(sort))
                .Distinct()
                .OrderBy(sort => sort)
                .ToList();
        }

        /// <summary>The title block types of the model.</summary>
        public static List<FamilySymbol> GetTitleBlocks(Document doc)
        {
            Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(GetTitleBlocks)}");
            if (doc == null)
                return new List<FamilySymbol>();
            return new FilteredElementCollector(doc)
                .OfCategory(BuiltInCategory.OST_TitleBlocks)
                .OfClass(typeof(FamilySymbol))
                .Cast<FamilySymbol>()
                .ToList();
        }

        /// <summary>
        /// The viewport types a detail viewport can take (its view title): the default viewport
        /// type and the types like it.
        /// </summary>
        public static List<ElementType> GetViewTitles(Document doc)
        {
            Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(GetViewTitles)}");
            var defaultType = doc?.GetElement(doc.GetDefaultElementTypeId(ElementTypeGroup.ViewportType)) as ElementType;
            if (defaultType == null)
                return new List<ElementType>();

            var ids = new List<ElementId> { defaultType.Id };
            ids.AddRange(defaultType.GetSimilarTypes().Where(id => id != defaultType.Id));
            return ids.Select(id => doc.GetElement(id)).OfType<ElementType>().ToList();
        }

        /// <summary>
        /// The editable text parameters of a sheet that uses the title block type, with the values
        /// they hold there: the first sheet carrying that title block is read. Empty when no sheet
        /// uses it.
        /// </summary>
        public static Dictionary<Parameter, string> GetSheetDefaultParameters(Document doc, ElementId titleBlockTypeId)
        {
            Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(GetSheetDefaultParameters)}");
            var result = new Dictionary<Parameter, string>();

            ViewSheet sheet = new FilteredElementCollector(doc)
                .OfCategory(BuiltInCategory.OST_TitleBlocks)
                .OfClass(typeof(FamilyInstance))
                .Cast<FamilyInstance>()
                .Where(titleBlock => titleBlock.GetTypeId() == titleBlockTypeId)
                .Select(titleBlock => doc.GetElement(titleBlock.OwnerViewId) as ViewSheet)
                .FirstOrDefault(viewSheet => viewSheet != null);
            if (sheet == null)
                return result;

            foreach (Parameter param in sheet.GetOrderedParameters())
            {
                if (param.IsReadOnly || param.StorageType != StorageType.String)
                    continue;
                result[param] = param.AsString() ?? "";
            }
            return result;
        }

        /// <summary>True when a family of that name is loaded in the model.</summary>
        public static bool IsFamilyLoaded(Document doc, string familyName)
        {
            Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(IsFamilyLoaded)}");
            return new FilteredElementCollector(doc)
                .OfClass(typeof(Family))
                .Any(family => family.Name == familyName);
        }

        /// <summary>
        /// Loads one of the add-in's families (Resources\familyName.rfa beside the add-in's
        /// folder) unless a family of that name is there already, and tells the user. True when
        /// the family is in the model afterwards.
        /// </summary>
        public static bool LoadGarbeRenFamily(Document doc, string familyName, string familyTitle, string familyDescription)
        {
            Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(LoadGarbeRenFamily)}");

            var assemblyDir = new FileInfo(Assembly.GetExecutingAssembly().Location).Directory;
            string familyPath = assemblyDir.Parent.FullName + @"\Resources\" + familyName + ".rfa";
            if (!File.Exists(familyPath))
            {
                MessageBox.Show($"Unable to locate '{familyName}.rfa' file.", $"Error Loading {familyTitle}.  Please reinstall Garberen to ensure the family is mapped correctly.", MessageBoxButton.OK, MessageBoxImage.Error);
                return false;
            }

            try
            {
                if (!IsFamilyLoaded(doc, familyName))
                {
                    using (var transaction = new Transaction(doc, "Load GarbeRen " + familyTitle))
                    {
                        transaction.Start();
                        doc.LoadFamily(familyPath);
                        transaction.Commit();
                    }
                }
                MessageBox.Show($"Family '{familyName}' has been loaded. {familyDescription}", $"{familyTitle} Loaded", MessageBoxButton.OK, MessageBoxImage.Information);
                return true;
            }
            catch (Exception ex)
            {
                Logger.LogError($"{nameof(ProjectTools)}.{nameof(LoadGarbeRenFamily)}", ex);
                return false;
            }
        }
    }
}
