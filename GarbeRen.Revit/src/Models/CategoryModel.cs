using System.Windows;
using Autodesk.Revit.DB;

namespace GarbeRen.Revit.Models;

/// <summary>
/// A Revit category (or subcategory) with a check state, for the category filters of the option
/// browser and the reference-plane subcategory picker. A null category is the "None" entry.
/// </summary>
public class CategoryModel : DependencyObject
{
    public static DependencyProperty CategoryProperty = DependencyProperty.Register("Category", typeof(Category), typeof(CategoryModel));

    public static DependencyProperty NameProperty = DependencyProperty.Register("Name", typeof(string), typeof(CategoryModel));

    public static DependencyProperty IsCheckedProperty = DependencyProperty.Register("IsChecked", typeof(bool), typeof(CategoryModel));

    public Category Category
    {
        get { return (Category)GetValue(CategoryProperty); }
        set { SetValue(CategoryProperty, value); }
    }

    public string Name
    {
        get { return (string)GetValue(NameProperty); }
        set { SetValue(NameProperty, value); }
    }

    public bool IsChecked
    {
        get { return (bool)GetValue(IsCheckedProperty); }
        set { SetValue(IsCheckedProperty, value); }
    }

    public CategoryModel(Category cat, bool isChecked)
    {
        Category = cat;
        Name = cat?.Name ?? "None";
        IsChecked = isChecked;
    }
}
