/*
 * Adds a rule string to ObjectOptBase and a search for an earlier option that matches it.
 * FindDuplicate walks the given list in order and returns the first option with the same Rule.
 * When a document is given, OptionLabelTools.GroupInPlaceOptionLabels must also accept that
 * option's Elem against this Elem; without a document, a matching Rule is enough.
 */
using System.Collections.ObjectModel;
using GarbeRen.Common.Models;

namespace GarbeRen.Revit.Models;

public class ObjectOpt : ObjectOptBase
{
  public ObjectOpt()
  {
    Rule = "";
    Elems = new ObservableCollection<Element>();
  }

  public static DependencyProperty RuleProperty = DependencyProperty.Register("Rule", typeof(string), typeof(ObjectOpt));
  public string Rule {
    get { return Conversions.ToString(GetValue(RuleProperty)); }
    set { SetValue(RuleProperty, value); }
  }

  /// <summary>
  /// Returns null when nothing matches, including for an empty list; when ps is null, a default
  /// ProjectSettings is used.
  /// </summary>
  public ObjectOpt FindDuplicate(List<ObjectOpt> DistinctOpts, Document doc = null, ProjectSettings ps = null)
  {
    Logger.LogDebug($"{nameof(ObjectOpt)}.{nameof(FindDuplicate)}");
    if (ps == null) ps = new ProjectSettings();
    bool opt_fault = false;
    foreach (var o in DistinctOpts)
    {
      if (o.Rule == Rule)
      {
        try
        {
          if (doc == null || OptionLabelTools.GroupInPlaceOptionLabels(doc, ps, Elem, o.Elem)) { return o; }
        }
        catch (InvalidOperationException ex)
        {
          // Failures from GroupInPlaceOptionLabels, identified by their Source string, are logged
          // and skipped so the search goes on. The warning box is shown at most once per call, and
          // any other InvalidOperationException is rethrown.
          if (ex.Source == $"{nameof(OptionLabelTools)}.{nameof(OptionLabelTools.GroupInPlaceOptionLabels)}")
          {
            Logger.LogWarning(ex);
            if (opt_fault == false)
            {
              MessageBox.Show(
                  ex.Message,
                  AssemblyTools.AssemblyProduct,
                  MessageBoxButton.OK,
                  MessageBoxImage.Warning);
              opt_fault = true;
            }
          }
          else
          {
            throw;
          }
        }
      }
    }
    return null;
  }
}
