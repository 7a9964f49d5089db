using Autodesk.Revit.DB;
using System;

namespace GarbeRen.Revit;

public partial class RdoConverterService
{
    #region Shared helpers — dest/source view option exposure and crop management

    /// <summary>
    /// Skips facade-prefixed views that do not belong to the winning option prefix.
    /// E.g. while matching for opt "014 DO", skip "028 DO..." or "042 FC..." view groups.
    /// </summary>
    private static bool ShouldSkipFacadeVariant(RdoConvertContext ctx, View sourceView, bool matchedByNormalisedName)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(ShouldSkipFacadeVariant)}");
		// Only facade-prefixed views matched by normalised name can be skipped here. A UniqueId or
		// exact-name match is always kept.
		if (!FacadePrefixPattern.IsMatch(sourceView.Name) || !matchedByNormalisedName)
            return false;
        // With no winning prefix set, no facade variant is skipped.
        if (string.IsNullOrEmpty(ctx.Inputs.FacadeWinningPrefix))
            return false;

        var winningFacadePrefix = ctx.Inputs.FacadeWinningPrefix;
        // The prefix comparison ignores case. For example, winning "014 DO" keeps "014 do East"
        // and skips "028 DO East".
        if (sourceView.Name.StartsWith(winningFacadePrefix, System.StringComparison.OrdinalIgnoreCase))
            return false;

        // The element id is appended because several skipped variants can share the same view name
        // in the report.
        var idSuffixedName = $"{sourceView.Name}  (id={sourceView.Id.Value})";
        Logger.LogInfo(
            $"{nameof(RdoConverterService)}: [{ctx.Inputs.TargetOptionName}] " +
            $"View '{sourceView.Name}' - not {winningFacadePrefix} facade variant, skipping.");
        ctx.Inputs.Result.ViewsSkipped++;
        ctx.Inputs.Result.ViewGroupDetails.Add(new RdoViewGroupDetail
        {
            ViewName = idSuffixedName,
            Succeeded = false,
            Reason = $"Not {winningFacadePrefix} facade variant - only {winningFacadePrefix} annotations copied to consolidated view for this option"
        });
        return true;
    }

    /// <summary>
    /// Skips shared elevation and section views, unless the source is a facade pass or the
    /// view name carries an option code; these are already populated by the facade pass.
    /// </summary>
    private static bool ShouldSkipInteriorElevation(RdoConvertContext ctx, View sourceView)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(ShouldSkipInteriorElevation)}");
		// Only elevation and section views are candidates. Every other view type passes.
		if (sourceView.ViewType is not ViewType.Elevation and not ViewType.Section)
            return false;
        if (ctx.Inputs.IsFacadeSource)
            return false;
        if (IsOptionCodeElevation(sourceView.Name))
            return false;

        Logger.LogInfo(
            $"{nameof(RdoConverterService)}: [{ctx.Inputs.TargetOptionName}] " +
            $"Skipping shared facade elev '{sourceView.Name}' - already populated by facade pass");
        // This skip is counted, but unlike the other skips it adds no ViewGroupDetail entry.
        ctx.Inputs.Result.ViewsSkipped++;
        return true;
    }

    /// <summary>
    /// Logs a DIAG entry for a facade-source destination view, including its crop box and the
    /// translation being applied.
    /// </summary>
    private static void LogFacadeDestViewDiag(View destView, string targetOptionName, XYZ translation)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(LogFacadeDestViewDiag)}");
        // Diagnostics must never abort the copy, so every failure here is only logged.
        try
        {
            var cropRaw = destView.CropBox;
            var cropInfo = cropRaw is not null
                ? $"({cropRaw.Min.X:F1},{cropRaw.Min.Y:F1},{cropRaw.Min.Z:F1})-({cropRaw.Max.X:F1},{cropRaw.Max.Y:F1},{cropRaw.Max.Z:F1})"
                : "null";
            Logger.LogInfo(
                $"{nameof(RdoConverterService)}.{nameof(LogFacadeDestViewDiag)}: [{targetOptionName}] DIAG destView '{destView.Name}' id={destView.Id.Value} cropBox={cropInfo} translation=({translation.X:F2},{translation.Y:F2},{translation.Z:F2})");
        }
        catch (Exception diagEx_)
        {
            Logger.LogWarning(
                $"{nameof(RdoConverterService)}.{nameof(LogFacadeDestViewDiag)}: [{targetOptionName}] DIAG failed — {diagEx_.Message}");
        }
    }

    /// <summary>
    /// Runs a transaction in <paramref name="destDoc"/> that sets the DESIGN_OPTION_ID on
    /// <paramref name="destView"/> to <paramref name="targetOptId"/>. Returns <c>true</c> when
    /// the exposure is in place and the caller should restore it after the spot copy.
    /// </summary>
    private static bool ExposeDestViewOption(
        Document destDoc, View destView, ElementId targetOptId, string targetOptionName)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(ExposeDestViewOption)}");
        var exposeSucceeded = false;
        using var transaction = new Transaction(destDoc,
            $"RDO: Expose DO in '{destView.Name}'");
        transaction.Start();
        try
        {
            var destOptParam = destView.get_Parameter(BuiltInParameter.DESIGN_OPTION_ID);
            // A missing or read-only parameter still commits an empty transaction. The method then
            // returns false, so the caller skips the restore.
            if (destOptParam is not null && !destOptParam.IsReadOnly)
            {
                destOptParam.Set(targetOptId);
                // Regenerate makes the new option assignment take effect before the copy reads the
                // view.
                destDoc.Regenerate();
                exposeSucceeded = true;
            }
            transaction.Commit();
            Logger.LogInfo(
                $"{nameof(RdoConverterService)}.{nameof(ExposeDestViewOption)}: [{targetOptionName}] exposed option in '{destView.Name}'");
        }
        catch (Exception exposeEx)
        {
            // Rollback undoes a partial Set, and false tells the caller there is nothing to
            // restore.
            transaction.RollBack();
            exposeSucceeded = false;
            Logger.LogWarning(
                $"{nameof(RdoConverterService)}.{nameof(ExposeDestViewOption)}: [{targetOptionName}] failed for '{destView.Name}' — {exposeEx.Message}");
        }
        return exposeSucceeded;
    }

    /// <summary>
    /// Restores the DESIGN_OPTION_ID on <paramref name="exposedDestView"/> back to
    /// <c>InvalidElementId</c> (i.e. Main Model) after the spot copy completes.
    /// </summary>
    private static void RestoreDestViewOption(
        Document destDoc, View exposedDestView, string targetOptionName)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(RestoreDestViewOption)}");
        using var restoreTx = new Transaction(destDoc,
            $"RDO: Restore '{exposedDestView.Name}' to Main Model");
        restoreTx.Start();
        try
        {
            var restoreParam = exposedDestView.get_Parameter(BuiltInParameter.DESIGN_OPTION_ID);
            if (restoreParam is not null && !restoreParam.IsReadOnly)
                restoreParam.Set(ElementId.InvalidElementId);
            restoreTx.Commit();
            Logger.LogInfo(
                $"{nameof(RdoConverterService)}.{nameof(RestoreDestViewOption)}: [{targetOptionName}] restored '{exposedDestView.Name}' to Main Model");
        }
        catch (Exception restoreEx)
        {
            restoreTx.RollBack();
            Logger.LogWarning(
                $"{nameof(RdoConverterService)}.{nameof(RestoreDestViewOption)}: [{targetOptionName}] failed for '{exposedDestView.Name}' — {restoreEx.Message}");
        }
    }

    /// <summary>
    /// Re-exposes the target option on the source view before the copy.
    /// The caller holds <paramref name="reexposeParam"/> and <paramref name="reexposeOrigId"/>
    /// so the source can be restored after the copy.
    /// </summary>
    private static void ReexposeSourceView(
        Document sourceDoc,
        View sourceView,
        ElementId targetOptionId,
        string targetOptionName,
        ref bool needsReexpose,
        out Parameter? reexposeParam,
        out ElementId reexposeOrigId)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(ReexposeSourceView)}");
		// The out values are assigned before any early return, so callers always see defined
		// values.
		reexposeParam = sourceView.get_Parameter(BuiltInParameter.DESIGN_OPTION_ID);
        reexposeOrigId = ElementId.InvalidElementId;
        // Without a writable parameter, needsReexpose is cleared so the caller skips both the
        // re-expose and the restore.
        if (reexposeParam is null || reexposeParam.IsReadOnly)
        {
            needsReexpose = false;
            return;
        }

        // The current option is captured before the change so RestoreSourceViewOption can put it
        // back exactly.
        reexposeOrigId = reexposeParam.AsElementId();
        try
        {
            using var reexposeTx = new Transaction(sourceDoc,
                $"RDO: Re-expose DO in source '{sourceView.Name}'");
            reexposeTx.Start();
            reexposeParam.Set(targetOptionId);
            sourceDoc.Regenerate();
            reexposeTx.Commit();
            Logger.LogInfo(
                $"{nameof(RdoConverterService)}.{nameof(ReexposeSourceView)}: [{targetOptionName}] " +
                $"exposed option in source '{sourceView.Name}'");
        }
        catch (Exception reexposeEx)
        {
            Logger.LogWarning(
                $"{nameof(RdoConverterService)}.{nameof(ReexposeSourceView)}: Could not re-expose DO in source '{sourceView.Name}' — {reexposeEx.Message}");
            // On failure the flag is cleared, so the caller does not try to restore a value that
            // was never changed.
            needsReexpose = false;
        }
    }

    /// <summary>
    /// Restores the source view's design option visibility after the spot copy.
    /// </summary>
    private static void RestoreSourceViewOption(
        Document sourceDoc,
        View sourceView,
        Parameter reexposeParam,
        ElementId reexposeOrigId)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(RestoreSourceViewOption)}");
        try
        {
            using var restoreTx = new Transaction(sourceDoc, "RDO: Restore DO visibility after spot copy");
            restoreTx.Start();
            // The captured original is written back rather than InvalidElementId, so a source view
            // that was already on an option keeps it.
            reexposeParam.Set(reexposeOrigId);
            restoreTx.Commit();
        }
        catch (Exception restoreEx)
        {
            Logger.LogWarning(
                $"{nameof(RdoConverterService)}.{nameof(RestoreSourceViewOption)}: Could not restore DO visibility for '{sourceView.Name}' — {restoreEx.Message}");
        }
    }

    /// <summary>
    /// Disables crop region + crop region visibility + annotation crop on
    /// <paramref name="sourceView"/> inside a transaction.
    /// Returns the original values so the caller can restore them.
    /// Sets <paramref name="cropWasChanged"/> to <c>true</c> once the crop transaction has been committed.
    /// </summary>
    private static void DisableSourceCrop(
        Document sourceDoc,
        View sourceView,
        string targetOptionName,
        out bool cropWasChanged,
        out Parameter? cropParam,
        out Parameter? cropVisParam,
        out Parameter? annoCropParam,
        out int origCrop,
        out int origCropVis,
        out int origAnnoCrop)
    {
        Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(DisableSourceCrop)}");
        cropParam = sourceView.get_Parameter(BuiltInParameter.VIEWER_CROP_REGION);
        cropVisParam = sourceView.get_Parameter(BuiltInParameter.VIEWER_CROP_REGION_VISIBLE);
        annoCropParam = sourceView.get_Parameter(BuiltInParameter.VIEWER_ANNOTATION_CROP_ACTIVE);
        // A missing parameter counts as 0 (off), so it never triggers a change.
        origCrop = cropParam?.AsInteger() ?? 0;
        origCropVis = cropVisParam?.AsInteger() ?? 0;
        origAnnoCrop = annoCropParam?.AsInteger() ?? 0;

        cropWasChanged = false;
        // cropWasChanged stays false here, so the caller has nothing to restore.
        if (origCrop == 0 && origCropVis == 0 && origAnnoCrop == 0)
            return; // Already disabled — nothing to change.

        try
        {
            using var tx = new Transaction(sourceDoc, $"RDO: Disable crop on source '{sourceView.Name}'");
            tx.Start();
            // Only settings that are currently on are written. Settings that were already off are
            // left untouched, which keeps the restore to the stored originals minimal.
            if (cropParam is not null && !cropParam.IsReadOnly && origCrop != 0)
                cropParam.Set(0);
            if (cropVisParam is not null && !cropVisParam.IsReadOnly && origCropVis != 0)
                cropVisParam.Set(0);
            if (annoCropParam is not null && !annoCropParam.IsReadOnly && origAnnoCrop != 0)
                annoCropParam.Set(0);
            // Regenerate applies the uncropped extents before the copy collects elements from the
            // view.
            sourceDoc.Regenerate();
            tx.Commit();
            // The flag is set only after Commit succeeds. A throw leaves it false, and the
            // transaction's disposal discards the partial changes.
            cropWasChanged = true;
            Logger.LogInfo(
                $"{nameof(RdoConverterService)}.{nameof(DisableSourceCrop)}: [{targetOptionName}] Disabled crop on source view '{sourceView.Name}'");
        }
        catch (Exception exCrop)
        {
            Logger.LogWarning(
                $"{nameof(RdoConverterService)}.{nameof(DisableSourceCrop)}: Could not disable crop on source '{sourceView.Name}' — {exCrop.Message}");
        }
    }

    #endregion
}
