/*
 * Base for option objects: one Elem and an observable Elems collection, both dependency
 * properties. The constructor gives each instance its own empty collection.
 */
using System.Collections.ObjectModel;

namespace GarbeRen.Revit.Models;

public class ObjectOptBase : DependencyObject
{
  public ObjectOptBase() => Elems = new ObservableCollection<Element>();

  public static DependencyProperty ElemProperty = DependencyProperty.Register("Elem", typeof(Element), typeof(ObjectOptBase));
  public Element Elem {
    get { return (Element)GetValue(ElemProperty); }
    set { SetValue(ElemProperty, value); }
  }

  /// <summary>
  /// Registered without a default value, so Elems would be null without the constructor's
  /// assignment.
  /// </summary>
  public static DependencyProperty ElemsProperty = DependencyProperty.Register("Elems", typeof(ObservableCollection<Element>), typeof(ObjectOptBase));
  public ObservableCollection<Element> Elems {
    get { return (ObservableCollection<Element>)GetValue(ElemsProperty); }
    set { SetValue(ElemsProperty, value); }
  }
}
