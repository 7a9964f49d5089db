/*
 * Prepares Revit models for a solve and supports the solve with file naming, unit conversion, view
 * handling, progress and project details. ProcessProjectFile picks a source document, reads its
 * option data and calls PrepForSolve, which fills the shared _ScopeBoxOpts and _deletedElements
 * fields. ProcessProjectFile then copies those fields into a new SolveItems entry and resets them,
 * so PrepForSolve must run before that copy. Failures are added to
 * ExtApp.thisApp.sl.GarbeRenFailureMessages and logged, or shown in a message box; none of these
 * helpers rethrows.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows.Controls;
using System.Collections.Generic;
using System.Diagnostics;

using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Autodesk.Revit.UI;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Electrical;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;
using GarbeRen.Logging;
using GarbeRen.Revit.Helpers;
using PCON.Revit;
using Newtonsoft.Json;
using FailureMessage = GarbeRen.Common.Models.FailureMessage;
namespace GarbeRen.Revit
{
  public partial class SolveHandler : Autodesk.Revit.UI.IExternalEventHandler
  {
    /// <summary>
    /// Builds the X-ray export path from the solved file name by calling into PCON. It returns an
    /// empty string when that call throws, so callers need to check for an empty result.
    /// </summary>
    public static string GenerateXrayExportFileName(DirectoryInfo diSolvedSetsXray, OptSet ost, RevitProjectFile rpf, Autodesk.Revit.DB.Document docSolve, bool mirror)
    {

      string xrayExFile = "";
      try
      {
        string filename = rpf.SolvedFileName;
        if (mirror)
        {
          filename = rpf.SolvedFileName + "-M"; // Add '-M' at the end of the file name for mirrored X-ray.
        }
        xrayExFile = PCONTools.GetFullNameOfExportXrayFile(docSolve, ost, diSolvedSetsXray.FullName, filename);
      }
      catch (Exception ex)
      {
        string message = ex.Message;
        // Four PCON loading and type exceptions get a fixed message that tells the user to update
        // PCON; any other exception keeps its own message.
        if (ex is InvalidOperationException) message = "The PCON application is not loaded or is not the latest version. Please ensure PCON is installed and up to date, then restart Revit.";
        else if (ex is TypeLoadException) message = "A required type from the PCON application could not be found. Please ensure PCON is installed and up to date, then restart Revit.";
        else if (ex is MissingMethodException) message = "A required method from the PCON application could not be found. Please ensure PCON is installed and up to date, then restart Revit.";
        else if (ex is InvalidCastException) message = "A data type returned from the PCON application was not as expected. Please ensure PCON is installed and up to date, then restart Revit.";
        // The failure is recorded and logged but not rethrown, so the solve goes on with an empty
        // export name.
        ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex.StackTrace, $"Error exporting Pipeline Connect : {message}"));
        Logger.LogWarning(ex);
      }
      return xrayExFile;
    }

    /// <summary>
    /// File-system exceptions show their own message and are logged as warnings. Any other
    /// exception shows the general error dialog and is logged as an error tagged with locationError
    /// plus ".Copy Solved File".
    /// </summary>
    public static void HandleExceptionWhenCreatingSolvedFile(Exception ex, string locationError)
    {
      if (ex is IOException || ex is PathTooLongException || ex is UnauthorizedAccessException || ex is DirectoryNotFoundException)
      {
        System.Windows.MessageBox.Show(ex.Message, "GarbeRen", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
        Logger.LogWarning(ex);
      }
      else
      {
        Logger.messageLogProvider.ShowErrorDialogForGeneralError();
        Logger.LogError($"{locationError}.Copy Solved File", ex);
      }
    }
    private void RefreshSolveDialog(UIApplication app, Autodesk.Revit.DB.Document doc, Autodesk.Revit.DB.Document docSolve)
    {
      Logger.LogDebug($"{nameof(SolveHandler)}.{nameof(RefreshSolveDialog)}");

      // The source document is activated first and docSolve second, so docSolve ends up as the
      // active document.
      SolveTools.ActivateDocument(app, doc);
      SolveTools.ActivateDocument(app, docSolve);
    }
    /// <summary>
    /// Scans every non-type view and activates the first one whose UniqueId matches exactly, then
    /// closes the other open views. A null docUi does nothing.
    /// </summary>
    private void ActivateMatchingView(UIDocument docUi, string viewUniqueId)
    {
      Logger.LogDebug($"{nameof(SolveHandler)}.{nameof(ActivateMatchingView)}");

      if (docUi == null) { return; }
      {
        var withBlock = new FilteredElementCollector(docUi.Document);
        withBlock.OfClass(typeof(View)).WhereElementIsNotElementType();
        bool activated = false;
        using (var enumerator = withBlock.GetEnumerator())
        {
          while (enumerator.MoveNext())
          {
            var view = (View)enumerator.Current;
            // CompareString with textCompare false compares text exactly, case included. The
            // activated flag limits activation and closing to the first match, while the loop
            // still runs over the remaining views.
            if (!activated && Operators.CompareString(view.UniqueId, viewUniqueId, false) == 0)
            {
              docUi.ActiveView = view;
              activated = true;
              CloseOtherViews(docUi, viewUniqueId);
            }
          }
        }
      }
    }
    private void CloseOtherViews(UIDocument docUi, string viewUniqueId)
    {
      Logger.LogDebug($"{nameof(SolveHandler)}.{nameof(CloseOtherViews)}");

      var views = docUi.GetOpenUIViews();
      // With only one open view there is nothing to close; Revit requires at least one open view.
      if (views.Count == 1) { return; }

      // Keeps open any view whose ElementId text or element UniqueId equals viewUniqueId, so a
      // match on either form is enough; every other open view is closed.
      var viewCanClose = views.Where(uiView => !(Operators.CompareString(uiView.ViewId.ToString(), viewUniqueId, false) == 0 || Operators.CompareString(docUi.Document.GetElement(uiView.ViewId).UniqueId, viewUniqueId, false) == 0));

      foreach (var uiView in viewCanClose)
      {
        uiView.Close();
      }
    }
    private void UpdateSolveProgress(ISolveProgress progress)
    {
      Logger.LogDebug($"{nameof(SolveHandler)}.{nameof(UpdateSolveProgress)}");

      // Elapsed time is measured from StartTime and the step count goes up by one before the
      // estimate is worked out.
      progress.ElapsedTime = DateAndTime.Now.Subtract(progress.StartTime);
      progress.CurrentValue += 1;
      if (progress is SolveOptionSetsProgress)
      {
        // Average ticks per finished set times sets left. Example: 60 s elapsed, CurrentValue 3,
        // MaxValue 10 gives 20 s × 7 = 140 s remaining. A CurrentValue of zero gives zero, which
        // avoids a division by zero.
        var timeToCompleteOneSet = SolveOptionSetsProgress.CurrentValue != 0 ? Convert.ToInt64((double)SolveOptionSetsProgress.ElapsedTime.Ticks / (double)SolveOptionSetsProgress.CurrentValue * (SolveOptionSetsProgress.MaxValue - SolveOptionSetsProgress.CurrentValue)) : 0;
        SolveOptionSetsProgress.EstimatedTimeRemaining = TimeSpan.FromTicks(Convert.ToInt64(timeToCompleteOneSet));
      }
      progress.WakeUp();
    }

    /// <summary>
    /// Gathers non-template plan views that carry a valid solve-view schema entity and fills
    /// _ScopeBoxOpts from them. The two list arguments are passed to GetScopeBoxOptElems, and the
    /// ids of deleted option labels go into _deletedElements.
    /// </summary>
    public void PrepForSolve(Autodesk.Revit.DB.Document doc, List<ViewPlan> _ExtAutoDimViews, List<ViewPlan> IntAutoDimViews)
    {
      var collector = new FilteredElementCollector(doc).OfClass(typeof(ViewPlan));
      var viewPlansU = collector.Cast<ViewPlan>().ToList();
      // Each view is paired with its DAO and schema entity to filter it, then mapped back to a
      // ViewPlan through the DAO's GetElement.
      var viewPlansD = viewPlansU.Select(vp => new { vp, vpDao = ElementDaoFactory.Create(vp) })
                            .Select(a => new { a.vp, a.vpDao, entDao = a.vpDao.GetEntity(SchemaProvider.SolveViewSchema((ElementDao)a.vpDao)) })
                            .Where(a => !a.vp.IsTemplate && a.entDao.IsValid())
                            .Select(a => new { a.vp, viewP = a.vpDao })
                            .Select(a => (ViewPlan)a.viewP.GetElement()).ToList();

      //'Load everything onto lists to store for later
      _ScopeBoxOpts = OptionTools.GetScopeBoxOptions(doc);
      OptionTools.GetScopeBoxOptionViews(doc, _ScopeBoxOpts, viewPlansD); // 'get valid solve views linked to scope box options
      OptionTools.GetScopeBoxOptElems(doc, _ScopeBoxOpts, _ExtAutoDimViews, IntAutoDimViews, viewPlansD);
      // The deletion result is cast to List<ElementId> and copied with ToList into the shared
      // field.
      _deletedElements = ((List<ElementId>)OptionLabelTools.DeleteAllOptionLabelsForSolve(doc)).ToList();
    }


    /// <summary>
    /// Picks the source document: the current document when rpf is null or its FileName equals the
    /// current model name; otherwise the file is opened and detached if workshared, and flagged for
    /// closing. A missing source file throws FileNotFoundException.
    /// </summary>
    public ProcessProjectFileResult ProcessProjectFile(RevitProjectFile rpf, Autodesk.Revit.DB.Document doc, UIApplication app, ref List<SolveItems> solveItems)
    {


      Autodesk.Revit.DB.Document docSource;
      bool shouldCloseDocument = false;
      //rpf = Nothing -> Using current sessional file for solving. This is possible when GarbeRen is solving in mass.
      if (rpf is null)
      {
        docSource = doc;
      }
      else
      {
        if (!File.Exists(rpf.SourceFilePath))
        {
          string path = rpf.SourceFilePath;
          throw new FileNotFoundException("File not found: " + path, path);
        }
        else if ((Operators.CompareString(rpf.FileName, ProjectTools.GetRevitModelName(doc), false) == 0))
        {
          docSource = doc;
        }
        else
        {
          docSource = SolveTools.OpenAndDetachIfWorkshared(app, rpf.SourceFilePath);
          shouldCloseDocument = true;
        }
      }

      // All option sets are read from docSource before PrepForSolve deletes option labels in it.
      string modelName = ProjectTools.GetRevitModelName(docSource);
      var batchPropertyOptions = OptionTools.GetBatchPropertyOptions(docSource);
      var textOptions = OptionTools.GetTextOptions(docSource);
      var propertyOptions = OptionTools.GetPropertyOptions(docSource, PropertyOptionCollectMode.ExcludeGroups);
      var objectOptions = OptionTools.GetObjectOptions(docSource);
      var transformOptions = OptionTools.GetTransformOptions(docSource);

      var extdimviews = new List<ViewPlan>();
      var intdimviews = new List<ViewPlan>();
      // Empty lists go in here and are stored in the solve item after PrepForSolve has used them.
      this.PrepForSolve(docSource, extdimviews, intdimviews);

      var solveItem = new SolveItems();
      solveItem.DocumentName = modelName;
      solveItem.ScopeBoxOpts = this._ScopeBoxOpts;
      solveItem.Extdimviews = extdimviews;
      solveItem.Intdimviews = intdimviews;
      solveItem.DeletedElements = _deletedElements;
      solveItem.BatchPropertyOptions = batchPropertyOptions;
      solveItem.TextOptions = textOptions;
      solveItem.PropertyOptions = propertyOptions;
      solveItem.ObjectOptions = objectOptions;
      solveItem.TransformOptions = transformOptions;
      solveItems.Add(solveItem);

      // The fields get new instances rather than being cleared, so the solve item just built keeps
      // the old lists while the next file starts empty.
      _deletedElements = new List<ElementId>();
      _ScopeBoxOpts = new List<ScopeBoxOpt>();

      // The caller decides whether to close the document, using ShouldCloseDocument.
      return new ProcessProjectFileResult
      {
        ProcessedDocument = docSource,
        SolveItem = solveItem,
        ShouldCloseDocument = shouldCloseDocument
      };
    }



    /// <summary>
    /// Wraps ProcessProjectFile. On any exception it sets sl.Failed, records and logs the failure,
    /// shows a message box and returns null, so callers must check for null.
    /// </summary>
    public ProcessProjectFileResult TryProcessProjectFile(RevitProjectFile rpf, Autodesk.Revit.DB.Document doc, UIApplication app, ref List<SolveItems> solveItems)
    {
      try { return ProcessProjectFile(rpf, doc, app, ref solveItems); }
      catch (Exception ex)
      {
        ExtApp.thisApp.sl.Failed = true;
        //Keep the understanding of stacktrace that is building up inside the method where the exception occured.
        ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex.StackTrace, $"An error occurred while preparing the model"));
        Logger.LogDebug("Failed to prepare model. Exception: " + ex.Message);
        Logger.LogWarning(ex);
        System.Windows.MessageBox.Show("An error occurred while preparing the model: " + ex.Message + "\r\n\r\n", "GarbeRen - Solve Failed", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
        return null;
      }
    }
    public double ConvertToDecimalFeetForMultifamilySolve(string value)
    {

      // A blank or whitespace value is read as zero.
      if (string.IsNullOrWhiteSpace(value)) { return (0); }
      if (MultifamilySolveSettings.Instance.IsMetricUnitForMultifamilySolve)
      {
        // In metric mode the whole value is read as millimetres and converted to Revit internal
        // feet.
        return UnitUtils.ConvertToInternalUnits(Conversions.ToDouble(value), UnitTypeId.Millimeters);
      }
      // Expects feet and inches separated by an apostrophe. A value without one, or without
      // inches, is read as whole feet; non-numeric parts make double.Parse throw.
      var splitValueFtNInch = value.Split('\'');
      var valueFt = splitValueFtNInch[0].Trim();
      var valueInch = splitValueFtNInch.Length > 1 ? splitValueFtNInch[1].Replace("\"", "").Trim() : "";

      var valueFtDouble = double.Parse(valueFt);
      var valueInchDouble = valueInch.Length > 0 ? double.Parse(valueInch) : 0d;

      // The sign comes from the text, so "-0' 6" still comes out negative. Example: "-5' 6\""
      // gives valueFt "-5" and valueInch "6", so 5 + 6/12 = 5.5, then × -1 = -5.5.
      var subFactor = valueFt.StartsWith("-") ? (-1) : 1;

      var valueInFt = Math.Abs(valueFtDouble) + (valueInchDouble / 12d);
      valueInFt *= subFactor;
      return valueInFt;
    }
    /// <summary>
    /// Shows group members found by GetMissedGroups in solid red in every solve view that allows
    /// graphic overrides, committing one transaction per group.
    /// </summary>
    private void MarkBadGroups(Autodesk.Revit.DB.Document doc)
    {
      Logger.LogDebug($"{nameof(SolveHandler)}.{nameof(MarkBadGroups)}");

      var previewService = new SolveInPlace.PreviewService();
      var missedGroups = new List<Group>();
      var badGroups = previewService.GetMissedGroups(doc, missedGroups);

      foreach (Group groupForBadMembers in badGroups)
      {
        var groupMemberIds = new HashSet<ElementId>();
        previewService.ExpandElement(doc, groupForBadMembers, groupMemberIds);

        var views = SettingTools.GetSolveViews(doc, true);
        var color = new Color(255, 0, 0);

        // The document must contain a solid fill pattern; if none is found, FirstOrDefault returns
        // null and reading its Id throws.
        var solidFillPatternElement = new FilteredElementCollector(doc)
          .OfClass(typeof(FillPatternElement))
          .Cast<FillPatternElement>()
          .FirstOrDefault(fpe => fpe.GetFillPattern().IsSolidFill);

        var overrideGraphicSettings = new OverrideGraphicSettings()
          .SetSurfaceForegroundPatternId(solidFillPatternElement.Id)
          .SetSurfaceForegroundPatternColor(color)
          .SetCutForegroundPatternId(solidFillPatternElement.Id)
          .SetCutForegroundPatternColor(color)
          .SetProjectionLineColor(color)
          .SetCutLineColor(color)
          .SetHalftone(false);

        using (var tr = new Transaction(doc, "Mark group members red"))
        {
          tr.Start();
          foreach (var viewModel in views)
          {
            var view = viewModel.View;
            // Views that are missing or that reject overrides are skipped.
            if (view is null || !view.AreGraphicsOverridesAllowed()) { continue; }
            foreach (var elementId in groupMemberIds)
            {
              view.SetElementOverrides(elementId, overrideGraphicSettings);
            }
          }

          tr.Commit();
        }
      }
    }
    /// <summary>
    /// Part of the IExternalEventHandler interface; this handler gives no name and returns null.
    /// </summary>
    public string GetName() { return null; }

    /// <summary>
    /// Inside one transaction, each key in paramMap is matched to a Project Information parameter
    /// by definition name, and the first match is set to the mapped text. Keys with no matching
    /// parameter are ignored.
    /// </summary>
    public void SetProjectInformation(Autodesk.Revit.DB.Document docSolve, Dictionary<string, string> paramMap)
    {
      Logger.LogDebug($"{nameof(SolveHandler)}.{nameof(SetProjectInformation)}");

      using (Transaction tr = new Transaction(docSolve, "Save Project Details"))
      {
        tr.Start();
        var collector = new FilteredElementCollector(docSolve);
        collector.OfCategory(BuiltInCategory.OST_ProjectInformation);
        // The first element in the Project Information category is used as the ProjectInfo.
        var projInfo = collector.ElementAtOrDefault(0) as ProjectInfo;
        var parameters = projInfo.GetOrderedParameters();
        foreach (var item in paramMap)
        {
          var uiElementName = item.Key;
          var paramText = item.Value;
          var paramTypeName = "Other";
          var parameter = parameters.Where(param => param.Definition.Name == uiElementName).ToList();

          if (parameter.Count > 0)
          {
            // Each Set call has its own try block, so one parameter that fails is recorded and
            // skipped while the rest are still set and the transaction still commits.
            try { parameter[0].Set(paramText); }
            catch (Exception ex)
            {
              ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex.StackTrace, $"Error populating project details: {ex.Message}"));
              Logger.LogWarning(ex);
            }
          }
        }

        tr.Commit();
      }
    }
  }
}
