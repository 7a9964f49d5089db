/*
 * Declares only enums with implicit values, one per window or panel. Each enum's numbers start at
 * zero and follow declaration order, so inserting or reordering a member shifts the numbers of
 * every member after it. Several enums reuse the same names (Save, Close, SaveAndClose,
 * RefreshLabels) at different positions, so a numeric value means something only within its own
 * type.
 */
namespace GarbeRen.Revit
{
    // Requests that the windows and view models hand to their IExternalEventHandler before raising
    // the ExternalEvent; each handler's Execute switches on its own request. The members are those
    // the handlers and their callers name.

    public enum BatchOptionBrowserRequest
    {
        /// <summary>
        /// Refresh comes first, so it is 0 and is what an unassigned field of this type holds.
        /// </summary>
        Refresh,
        SelectElements,
        ShowElements,
        ExcludeObjects,
        IncludeObjects,
        RemoveExcludeObjects,
        RemoveIncludeObjects,
        AddPropertyOption,
        EditPropertyOption,
        DeletePropertyOption
    }

    public enum EditLinkedFileOptRequest
    {
        /// <summary>
        /// RefreshLabels is 0 and Save is 1 here, the same as in the EditPropertyOpt,
        /// EditObjectOpt, EditTextOpt and EditExtOpeningAutoDim request enums.
        /// </summary>
        RefreshLabels,
        Save,
        Close,
        SaveAndClose,
        PickAnotherLinkedFileOpt,
        AddRevitLink,
        EditRevitLink,
        DeleteRevitLink,
        AddCADLink,
        EditCADLink,
        DeleteCADLink,
        SaveRevitLink
    }

    public enum EditScopeBoxOptRequest
    {
        SelFromPlanes,
        SelToPlanes,
        Save,
        /// <summary>
        /// RefreshLabels is 3 here but 0 in EditLinkedFileOptRequest, so casting a value from one
        /// enum to the other picks a different member.
        /// </summary>
        RefreshLabels,
        Close,
        SaveAndClose,
        PickAnotherScopeBox
    }

    public enum SolveHistoryRequest
    {
        Refresh,
        SelectFailingElements,
        SelectAdditionalElements,
        ShowFailingElements,
        CopyFailingElements,
        ShowAdditionalElements,
        CopyAdditionalElements,
        PurgeSolveLogs
    }

    public enum EditOptionsPanelRequest
    {
        RefreshMainPage,
        FindReplace,
        RenameOptionSet,
        RenameOptionSets,
        IsPipelineLinked,
        SyncPipelineOpts,
        SaveAutoGenerateCode
    }

    public enum DetailBrowserRequest
    {
        SelectBubble,
        ShowBubble,
        SelectDetail,
        ShowDetail,
        EditBubbleWithinSelDetail,
        RemoveBubbleWithinSelDetail,
        EditBubble,
        RemoveBubble
    }

    public enum EditTransOptRequest
    {
        SelRotatePlanes,
        SelMirrorPlane,
        RefreshLabels,
        Save,
        Close,
        SaveAndClose,
        PickAnotherTransformOpt
    }

    public enum QuickSheetsRequest
    {
        RefreshAll,
        EditSheet,
        CloneSheet,
        DeleteSheet,
        OpenSheet,
        InsertView,
        PurgeViews
    }

    public enum EditExtOpeningAutoDimRequest
    {
        RefreshLabels,
        Save,
        Close,
        SaveAndClose,
        PickAnotherExtOpeningAutoDimOpt
    }

    public enum OptionBrowserRequest
    {
        Refresh,
        SelectElements,
        ShowElements,
        EditOptionTool,
        RemoveOptionTool
    }

    public enum ViewSectionMarkerHandlerRequest
    {
        Refresh,
        SelChanged,
        SetLocation,
        UnsetLocation,
        MoveToPoint,
        MoveFromToPoint,
        MoveToSetLocation,
        MoveAllToSetLocations,
        GoToView,
        Duplicate,
        DuplicateWithDetailing,
        DuplicateAsDependent
    }

    public enum EditPropertyOptRequest
    {
        RefreshLabels,
        Save,
        Close,
        SaveAndClose,
        PickAnotherPropertyOpt
    }

    public enum EditIntAutoDimWallOverrideRequest
    {
        RefreshLabels,
        Save,
        Close,
        SaveAndClose
    }

    public enum SelPropertyOptRequest
    {
        /// <summary>
        /// The seven Sel...Request enums share this order (SelChanged 0, RemoveOpt 1,
        /// ShowEditDialog 2), but they are still separate types.
        /// </summary>
        SelChanged,
        RemoveOpt,
        ShowEditDialog
    }

    public enum EditObjectOptRequest
    {
        RefreshLabels,
        Save,
        Close,
        SaveAndClose,
        PickAnotherObjectOpt
    }

    public enum EditTextOptRequest
    {
        RefreshLabels,
        Save,
        Close,
        SaveAndClose,
        PickAnotherTextOpt
    }

    public enum EditIntAutoDimLineRequest
    {
        RefreshLabels,
        /// <summary>
        /// SaveAndClose comes before Save here, so SaveAndClose is 1 and Save is 7. In the
        /// Edit...OptRequest enums, Save is 1.
        /// </summary>
        SaveAndClose,
        Close,
        SelectOffsetLine,
        RemoveAll,
        SelectDimensionLine,
        RemoveOffsetLine,
        Save
    }

    public enum ViewSelectorRequest
    {
        SelectReferencePlanes,
        Reset,
        ResetAndClose,
        SetHome
    }

    public enum ReviewDetailAssociationsRequest
    {
        /// <summary>
        /// OK is 0, so a default ReviewDetailAssociationsRequest reads as OK rather than Cancel.
        /// </summary>
        OK,
        Cancel,
        SelectItem,
        ShowItem
    }

    public enum SelTextOptRequest
    {
        SelChanged,
        RemoveOpt,
        ShowEditDialog
    }

    public enum EditDetailBubbleRequest
    {
        Save,
        Close,
        PickAnotherBubble
    }

    public enum SelObjectOptRequest
    {
        SelChanged,
        RemoveOpt,
        ShowEditDialog
    }

    public enum SelTransOptRequest
    {
        SelChanged,
        RemoveOpt,
        ShowEditDialog
    }

    public enum SelExtOpeningAutoDimRequest
    {
        SelChanged,
        RemoveOpt,
        ShowEditDialog
    }

    public enum SelIntAutoDimWallOverrideRequest
    {
        SelChanged,
        RemoveOpt,
        ShowEditDialog
    }

    public enum SelLinkedFileOptRequest
    {
        SelChanged,
        RemoveOpt,
        ShowEditDialog
    }

    public enum ServerPanelRequest
    {
        /// <summary>
        /// StartServer is 0, so an unassigned ServerPanelRequest reads as StartServer.
        /// </summary>
        StartServer,
        StopServer
    }

    public enum EditLinkedProjectRequest
    {
        SaveAndClose,
        Close
    }

    public enum DynomiteRequest
    {
        /// <summary>
        /// Execute is the only member, so it is 0 and also the value of any unset DynomiteRequest.
        /// </summary>
        Execute
    }

    public enum RdoConverterRequest
    {
        /// <summary>
        /// None is 0, so a default RdoConverterRequest reads as None rather than Convert, and only
        /// an explicit assignment yields Convert.
        /// </summary>
        None,
        Convert
    }
}
