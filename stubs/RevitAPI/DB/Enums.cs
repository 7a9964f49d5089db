// Stand-in for the Revit API (RevitAPI.dll): the enumerations of Autodesk.Revit.DB that the add-in (013)
// names, with the members it uses. Built-in categories and parameters that 013 also compares by number
// carry those numbers; the others get distinct values of their own.
namespace Autodesk.Revit.DB
{
    public enum BuiltInCategory
    {
        INVALID = -1,
        OST_AnnotationSymbols = -2100000,
        OST_CLines = -2000530,
        OST_Cameras = -2000500,
        OST_CaseworkTags = -2100001,
        OST_Ceilings = -2000038,
        OST_Constraints = -2100002,
        OST_CurtainWallMullions = -2100003,
        OST_CurtainWallPanels = -2100004,
        OST_DetailComponents = -2002000,
        OST_Dimensions = -2000260,
        OST_DoorTags = -2100005,
        OST_Doors = -2000023,
        OST_ElectricalEquipmentTags = -2100006,
        OST_ElectricalFixtureTags = -2100007,
        OST_Floors = -2000032,
        OST_FurnitureTags = -2100008,
        OST_GenericAnnotation = -2000150,
        OST_GenericModelTags = -2100009,
        OST_Grids = -2000220,
        OST_IOSAttachedDetailGroups = -2100010,
        OST_IOSDetailGroups = -2000096,
        OST_IOSModelGroups = -2000095,
        OST_ImageViews = -2100011,
        OST_KeynoteTags = -2100012,
        OST_Levels = -2000240,
        OST_LightingFixtureTags = -2100013,
        OST_Lines = -2000051,
        OST_MultiCategoryTags = -2100014,
        OST_ProjectBasePoint = -2100015,
        OST_ProjectInformation = -2003101,
        OST_ReferenceLines = -2100016,
        OST_Roofs = -2000035,
        OST_RoomSeparationLines = -2000066,
        OST_RoomTags = -2100017,
        OST_Rooms = -2000160,
        OST_RvtLinks = -2001352,
        OST_Schedules = -2100018,
        OST_ScopeBoxes = -2100019,
        OST_SheetNames = -2100020,
        OST_Sheets = -2003100,
        OST_SpecialityEquipmentTags = -2100021,
        OST_SpotCoordinates = -2100022,
        OST_SpotElevations = -2100023,
        OST_SpotSlopes = -2100024,
        OST_StructuralFramingTags = -2100025,
        OST_TextNotes = -2000300,
        OST_TitleBlocks = -2000280,
        OST_Viewers = -2100026,
        OST_Views = -2000279,
        OST_VolumeOfInterest = -2006000,
        OST_Walls = -2000011,
        OST_WindowTags = -2100027,
        OST_Windows = -2000014
    }
    /// <summary>
    /// Every member here takes the next whole number from zero. In Revit the ViewType numbers are
    /// not consecutive, so a view type that is cast to int, stored or compared as a number will not
    /// match Revit.
    /// </summary>
    public enum ViewType
    {
        Undefined,
        FloorPlan,
        EngineeringPlan,
        AreaPlan,
        CeilingPlan,
        Elevation,
        Section,
        Detail,
        ThreeD,
        Schedule,
        DraftingView,
        DrawingSheet,
        Legend,
        Report,
        ProjectBrowser,
        SystemBrowser,
        CostReport,
        LoadsReport,
        PresureLossReport,
        ColumnSchedule,
        PanelSchedule,
        Walkthrough,
        Rendering,
        SystemsAnalysisReport,
        Internal
    }
    public enum BuiltInParameter
    {
        ARROW_SIZE = -1100000,
        CLINE_SUBCATEGORY = -1006220,
        DATUM_TEXT = -1008000,
        DATUM_VOLUME_OF_INTEREST = -1100001,
        DELETED_ELEMENT = -1100002,
        DESIGN_OPTION_ID = -1013201,
        DESIGN_OPTION_SET_PARAM = -1100003,
        DIM_ARROW_TYPE = -1100004,
        DIM_LINE_EXTENSION = -1100005,
        DIM_REFERENCE_ATTACHMENT_DIMLINE_1 = -1100006,
        DIM_SPACING_JUST = -1100007,
        DIM_STYLE_DIM_LINE_SNAP_DIST = -1100008,
        DIM_TEXT_DISPLACEMENT = -1100009,
        DIM_TEXT_OFFSET = -1100010,
        ELEM_CATEGORY_PARAM_MT = -1100011,
        ELEM_LINETYPE_PARAM = -1100012,
        ELEM_PARTITION_PARAM = -1100013,
        EXT_LINE_LENGTH = -1100014,
        FUNCTION_PARAM = -1100015,
        GRID_SPACING_JUST = -1100016,
        INVALID_VALUE_BUILTINPARAMETER = -1,
        LEADER_ARROWHEAD = -1100017,
        LEADER_LINE = -1100018,
        LEADER_LINE_WEIGHT = -1100019,
        LINE_TICK_MARK = -1100020,
        OPTION_SET_ID = -1100021,
        OPTION_SET_ID_PARAM = -1100022,
        SHEET_NUMBER = -1100023,
        SHOW_HIDDEN_LINES = -1100024,
        TEXT_ALIGN_HORZ = -1006308,
        TEXT_ALIGN_VERT = -1006309,
        TEXT_BACKGROUND = -1100025,
        TEXT_FONT = -1100026,
        TEXT_SIZE = -1100027,
        TEXT_WIDTH_SCALE = -1100028,
        TICK_SIZE = -1100029,
        VIEWER_ANNOTATION_CROP_ACTIVE = -1005094,
        VIEWER_CROP_REGION = -1005090,
        VIEWER_CROP_REGION_VISIBLE = -1005091,
        VIEWER_DISCIPLINE = -1100030,
        VIEWER_INITIAL_PAGE = -1100031,
        VIEWER_INITIAL_ZOOM = -1100032,
        VIEWER_OPTION_VISIBILITY = -1005001,
        VIEWER_SHEET_NUMBER = -1100034,
        VIEWER_SHOW_CALLOUT = -1100035,
        VIEWER_VOLUME_OF_INTEREST_CROP = -1012201,
        VIEWPORT_SHEET_NUMBER = -1100036,
        VIEW_DESCRIPTION = -1100037,
        VIEW_FAMILY = -1100038,
        VIEW_GROUP = -1100039,
        VIEW_NAME = -1005112,
        VIEW_REFERENCING_DETAIL = -1100040,
        VIEW_REFERENCING_SHEET = -1100041,
        VIEW_SCALE = -1100042,
        VIEW_TYPE = -1012106,
        VOLUME_OF_INTEREST_NAME = -1100043,
        WALL_CENTER_LOCATION = -1100044
    }
    public enum StorageType { None, Integer, Double, String, ElementId }
    public enum DisplayUnit { METRIC, IMPERIAL }
    public enum PlanViewPlane { BottomClipPlane, CutPlane, TopClipPlane, ViewDepthPlane }
    public enum ElementTypeGroup { LinearDimensionType, TextNoteType, ViewTypeCeilingPlan, ViewTypeFloorPlan, ViewTypeStructuralPlan, ViewportType }
    public enum LinkedFileStatus { Invalid, Loaded, Unloaded, NotFound, InClosedWorkset, LocallyUnloaded }
    public enum PathType { Absolute, Relative, Server }
    public enum DetachFromCentralOption { DetachAndPreserveWorksets, DoNotDetach }
    public enum CategoryType { Invalid, Model, Annotation, Internal, AnalyticalModel }
    public enum FailureProcessingResult { Continue, ProceedWithRollBack, ProceedWithCommit, WaitForUserInput }
    public enum TransactionStatus { Uninitialized, Started, RolledBack, Committed, Pending, Error, Proceed }
    public enum WorksetKind { OtherWorkset, UserWorkset, FamilyWorkset, StandardWorkset, ViewWorkset }
    public enum ShellLayerType { Exterior, Interior }
    public enum HorizontalTextAlignment { Center, Left }
    public enum LineScaling { PaperSpace, SheetSpace, ViewScale }
    public enum ViewDuplicateOption { AsDependent, Duplicate, WithDetailing }
    public enum CurveIntersectResultOption { Detailed }
    public enum SetComparisonResult { Disjoint, Overlap, Subset, Superset, Equal }
    public enum WallKind { Basic }
    public enum FailureSeverity { None, Warning, Error, DocumentCorruption }
    public enum OpenConflictResult { DetachFromCentral, DiscardLocalChangesAndOpenLatestVersion, KeepLocalChanges }
    public enum TextNoteLeaderTypes { TNLT_STRAIGHT_L, TNLT_STRAIGHT_R }
    public enum GraphicsStyleType { Projection }
    public enum WallFunction { Interior }
    public enum TextAlignFlags { TEF_ALIGN_BOTTOM, TEF_ALIGN_TOP }
    public enum OpenConflictScenario { OutOfDate, VersionArchived }
    public enum DuplicateTypeAction { UseDestinationTypes }
    public enum DisplayStyle { Undefined, Wireframe, HLR, Shading, ShadingWithEdges, Rendering, Realistic }
    public enum ViewDetailLevel { Undefined, Coarse, Medium, Fine }
    public enum FamilySource { Project }
    public enum WallLocationLine { WallCenterline, CoreCenterline, FinishFaceExterior, FinishFaceInterior, CoreExterior, CoreInterior }
    public enum SpacingRuleJustification { Beginning, Center, End }
    public enum ViewDiscipline { Architectural, Structural, Mechanical, Electrical, Plumbing, Coordination }
    public enum ChangePriority { Annotations, Views }
    public enum VerticalTextAlignment { Middle, Top }
    public enum PrintRange { Current, Visible, Select }
    public enum UnitSystem { Metric, Imperial }
    public enum IFCVersion { IFC2x2, IFC4 }
    public enum FailureResolutionType
    {
        Invalid,
        Default,
        DeleteElements,
        SkipElements,
        MoveElements,
        FixElements,
        DetachElements,
        QuitEditMode,
        UnlockConstraints,
        SetValue,
        SaveDocument,
        ShowElements,
        Others
    }
    public enum ExternalFileReferenceType { CADLink, DWFMarkup, Decal, RevitLink, KeynoteTable, AssemblyCodeTable, IFCLink, PointCloud }
    public enum BuiltInParameterGroup { INVALID = -1 }
}
