// Stand-in for the Revit API (RevitAPI.dll): Category, Categories, CategorySet, CategoryNameMap,
// GraphicsStyle. A document makes one Category per built-in category on first use; its Id is the
// built-in category's value.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public class Category : APIObject
    {
        private readonly Document doc;
        private readonly Dictionary<string, Category> subCategories = new Dictionary<string, Category>();
        private readonly Dictionary<GraphicsStyleType, GraphicsStyle> styles = new Dictionary<GraphicsStyleType, GraphicsStyle>();
        private static long nextSubId = -3000000;

        internal Category(Document doc, BuiltInCategory bic)
        {
            this.doc = doc;
            BuiltInCategory = bic;
            Id = new ElementId(bic);
            // Names come from the enum name without the OST_ prefix, so OST_GenericAnnotation
            // gives "GenericAnnotation", unlike Revit, which gives localized display names such as
            // "Generic Annotations".
            Name = bic.ToString().StartsWith("OST_") ? bic.ToString().Substring(4) : bic.ToString();
            // Only Model or Annotation is given: a listed category or a name ending in "Tags"
            // (such as OST_DoorTags) is Annotation, and all others are Model. Revit also reports
            // other types, such as Internal.
            CategoryType = CategoryTypes.Annotation.Contains(bic) || bic.ToString().EndsWith("Tags") ? CategoryType.Annotation : CategoryType.Model;
        }

        private Category(Document doc, Category parent, string name)
        {
            this.doc = doc;
            Parent = parent;
            BuiltInCategory = BuiltInCategory.INVALID;
            // Subcategory ids count down from -3000000 in one static counter shared by all
            // documents, whereas Revit gives subcategories positive element ids.
            Id = new ElementId(nextSubId--);
            Name = name;
            CategoryType = parent.CategoryType;
        }

        public ElementId Id { get; }
        public string Name { get; set; }
        public BuiltInCategory BuiltInCategory { get; }
        public CategoryType CategoryType { get; }
        public Category Parent { get; }
        public Color LineColor { get; set; } = new Color(0, 0, 0);
        public CategoryNameMap SubCategories => new CategoryNameMap(subCategories);
        public bool IsValid => true;

        private readonly Dictionary<GraphicsStyleType, int> lineWeights = new Dictionary<GraphicsStyleType, int>();
        private readonly Dictionary<GraphicsStyleType, ElementId> linePatterns = new Dictionary<GraphicsStyleType, ElementId>();
        public void SetLineWeight(int lineWeight, GraphicsStyleType graphicsStyleType) { lineWeights[graphicsStyleType] = lineWeight; }
        public void SetLinePatternId(ElementId linePatternId, GraphicsStyleType graphicsStyleType) { linePatterns[graphicsStyleType] = linePatternId; }

        public GraphicsStyle GetGraphicsStyle(GraphicsStyleType graphicsStyleType)
        {
            if (!styles.TryGetValue(graphicsStyleType, out var gs))
            {
                gs = doc.AddElement(new GraphicsStyle { Name = Name, GraphicsStyleCategory = this, GraphicsStyleType = graphicsStyleType });
                styles[graphicsStyleType] = gs;
            }
            return gs;
        }

        internal Category AddSubCategory(string name)
        {
            if (!subCategories.TryGetValue(name, out var c))
                subCategories[name] = c = new Category(doc, this, name);
            return c;
        }

        public static Category GetCategory(Document document, BuiltInCategory categoryId) => document.GetOrAddCategory(categoryId);
        /// <summary>
        /// Any id is cast to a built-in category and a category is made for it, so a wall's id 1000
        /// yields a category. Revit returns null for ids that are not categories.
        /// </summary>
        public static Category GetCategory(Document document, ElementId categoryId) =>
            categoryId == null || categoryId == ElementId.InvalidElementId ? null : document.GetOrAddCategory((BuiltInCategory)categoryId.Value);

        public override bool Equals(object obj) => obj is Category c && c.Id == Id;
        public override int GetHashCode() => Id.GetHashCode();

        private static class CategoryTypes
        {
            internal static readonly HashSet<BuiltInCategory> Annotation = new HashSet<BuiltInCategory>
            {
                BuiltInCategory.OST_Lines, BuiltInCategory.OST_GenericAnnotation, BuiltInCategory.OST_TextNotes, BuiltInCategory.OST_Dimensions,
                BuiltInCategory.OST_Grids, BuiltInCategory.OST_Levels, BuiltInCategory.OST_CLines, BuiltInCategory.OST_Viewers, BuiltInCategory.OST_VolumeOfInterest,
                BuiltInCategory.OST_SpotSlopes, BuiltInCategory.OST_SpotElevations, BuiltInCategory.OST_SpotCoordinates, BuiltInCategory.OST_TitleBlocks,
                BuiltInCategory.OST_IOSDetailGroups, BuiltInCategory.OST_IOSAttachedDetailGroups, BuiltInCategory.OST_Constraints, BuiltInCategory.OST_ReferenceLines,
            };
        }
    }

    /// <summary>The document's categories, keyed by name.</summary>
    public class Categories : IEnumerable
    {
        private readonly Document doc;
        internal Categories(Document doc) { this.doc = doc; }
        /// <summary>
        /// Only categories already made by GetOrAddCategory are counted or found by name, unlike
        /// Revit, whose collection holds every category of the document.
        /// </summary>
        public int Size => doc.Categories.Count();
        public bool IsEmpty => Size == 0;
        public Category get_Item(BuiltInCategory categoryId) => Category.GetCategory(doc, categoryId);
        public Category get_Item(string name) => doc.Categories.FirstOrDefault(c => c.Name == name);
        /// <summary>
        /// An existing subcategory of that name is returned here, whereas Revit throws when the
        /// name is already in use.
        /// </summary>
        public Category NewSubcategory(Category parentCategory, string name) => parentCategory.AddSubCategory(name);
        public bool Contains(string name) => get_Item(name) != null;
        public IEnumerator GetEnumerator() => doc.Categories.ToList().GetEnumerator();
        public CategoryNameMapIterator ForwardIterator() => new CategoryNameMapIterator(doc.Categories.ToList());
    }

    public class CategoryNameMap : IEnumerable
    {
        private readonly Dictionary<string, Category> map;
        internal CategoryNameMap(Dictionary<string, Category> map) { this.map = map; }
        public int Size => map.Count;
        public bool IsEmpty => map.Count == 0;
        public bool Contains(string key) => map.ContainsKey(key);
        public Category get_Item(string key) => map.TryGetValue(key, out var c) ? c : null;
        public IEnumerator GetEnumerator() => map.Values.ToList().GetEnumerator();
    }

    public class CategoryNameMapIterator : IEnumerator
    {
        private readonly List<Category> items;
        private int index = -1;
        internal CategoryNameMapIterator(List<Category> items) { this.items = items; }
        public object Current => items[index];
        public bool MoveNext() => ++index < items.Count;
        public void Reset() { index = -1; }
    }

    public class CategorySet : IEnumerable
    {
        private readonly List<Category> items = new List<Category>();
        public int Size => items.Count;
        public bool IsEmpty => items.Count == 0;
        public bool Insert(Category item) { if (items.Contains(item)) return false; items.Add(item); return true; }
        public bool Contains(Category item) => items.Contains(item);
        public int Erase(Category item) => items.Remove(item) ? 1 : 0;
        public void Clear() => items.Clear();
        public IEnumerator GetEnumerator() => items.GetEnumerator();
    }

    public class GraphicsStyle : Element
    {
        public Category GraphicsStyleCategory { get; internal set; }
        public GraphicsStyleType GraphicsStyleType { get; internal set; }
    }
}
