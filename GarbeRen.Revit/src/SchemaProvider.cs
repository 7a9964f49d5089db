/*
 * Converts Autodesk Revit extensible-storage Schema objects into SchemaDto objects from the
 * DataIsolation DTO namespace. Every static method follows the same three steps. It writes a debug
 * log entry naming itself, gets a Schema from a MySchemas member, and passes that Schema through
 * the shared static schemaMapper, returning the mapper's result unchanged. Nothing is cached, so
 * each call fetches and maps again. Methods that take an ElementDao unwrap it to a Revit element
 * first and pass that element, or null, into the schema call. Several public names call MySchemas
 * members with a different suffix, so a method's name does not always match the member it reaches.
 */
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.DataIsolation.DTOs;
using Autodesk.Revit.DB.ExtensibleStorage;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Holds no instance state because every member is static. The only shared state is
    /// schemaMapper, which each method reads at call time, so replacing the mapper before a call
    /// changes the DTO that call returns.
    /// </summary>
    public class SchemaProvider
    {
        /// <summary>
        /// The type initializer sets this field once, the first time SchemaProvider is touched and
        /// before any method body runs. If MapperFactory.GetSchemaMapper throws there, the runtime
        /// wraps the failure in a TypeInitializationException, and later uses of the class fail the
        /// same way. The field is public and not readonly, so other code may assign a different
        /// IMapper&lt;Schema, SchemaDto&gt;. Because each method reads the field when it runs, such
        /// an assignment takes effect for all later calls. A null value here would make every
        /// MapToDto call throw NullReferenceException.
        /// </summary>
        public static IMapper<Schema, SchemaDto> schemaMapper = MapperFactory.GetSchemaMapper();
        
        /// <summary>
        /// An instance can be created, but it carries nothing because no field or method here is an
        /// instance member. Calls therefore go through the type name, for example
        /// SchemaProvider.IntAutoDimWallModeSchema().
        /// </summary>
        public SchemaProvider(){}
        
        /// <summary>
        /// Sets the pattern the methods below repeat: no arguments, one log entry, one schema fetch
        /// and one mapping. No method in this class catches anything, so an exception from the
        /// fetch or from MapToDto reaches the caller unchanged.
        /// </summary>
        public static SchemaDto IntAutoDimWallModeSchema()
        {
            // nameof is resolved at compile time, so this entry reads exactly
            // "SchemaProvider.IntAutoDimWallModeSchema" and follows a rename of the method
            // automatically. If this line is copied into a new method, the second nameof must be
            // changed, or the log will name the wrong method.
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(IntAutoDimWallModeSchema)}");

            // The fetch comes after logging, so the debug entry is written even when getting the
            // schema throws, and the log then shows which method failed.
            var schema = MySchemas.IntAutoDimWallModeSchema();
            // The mapper's result is returned as is, with no null check or further change, so the
            // caller receives exactly what MapToDto produces for this schema.
            return schemaMapper.MapToDto(schema);
        }

        /// <summary>
        /// The three HideDimensions methods, prefixed Int, ExtOpg and ExtWall, each call their own
        /// MySchemas member of the same name. The caller's choice of method decides which of the
        /// three schemas comes back.
        /// </summary>
        public static SchemaDto IntAutoDimHideDimensionsSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(IntAutoDimHideDimensionsSchema)}");

            var schema = MySchemas.IntAutoDimHideDimensionsSchema();
            return schemaMapper.MapToDto(schema);
        }

        public static SchemaDto ExtOpgAutoDimHideDimensionsSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(ExtOpgAutoDimHideDimensionsSchema)}");

            var schema = MySchemas.ExtOpgAutoDimHideDimensionsSchema();
            return schemaMapper.MapToDto(schema);
        }

        public static SchemaDto ExtWallAutoDimHideDimensionsSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(ExtWallAutoDimHideDimensionsSchema)}");

            var schema = MySchemas.ExtWallAutoDimHideDimensionsSchema();
            return schemaMapper.MapToDto(schema);
        }

        /// <summary>
        /// Splits three ways like the HideDimensions methods above, with one MySchemas member for
        /// each of the Int, ExtOpg and ExtWall prefixes.
        /// </summary>
        public static SchemaDto IntAutoDimRelocateDimensionsSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(IntAutoDimRelocateDimensionsSchema)}");

            var schema = MySchemas.IntAutoDimRelocateDimensionsSchema();
            return schemaMapper.MapToDto(schema);
        }

        public static SchemaDto ExtOpgAutoDimRelocateDimensionsSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(ExtOpgAutoDimRelocateDimensionsSchema)}");

            var schema = MySchemas.ExtOpgAutoDimRelocateDimensionsSchema();
            return schemaMapper.MapToDto(schema);
        }

        public static SchemaDto ExtWallAutoDimRelocateDimensionsSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(ExtWallAutoDimRelocateDimensionsSchema)}");

            var schema = MySchemas.ExtWallAutoDimRelocateDimensionsSchema();
            return schemaMapper.MapToDto(schema);
        }

        /// <summary>
        /// This is the singular counterpart of IntAutoDimWallTypeOverridesSchema further down. The
        /// two call different MySchemas members, so the one-letter difference in the name selects a
        /// different member.
        /// </summary>
        public static SchemaDto IntAutoDimWallTypeOverrideSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(IntAutoDimWallTypeOverrideSchema)}");

            var schema = MySchemas.IntAutoDimWallTypeOverrideSchema();
            return schemaMapper.MapToDto(schema);
        }

        /// <summary>
        /// Pairs with IntAutoDimWallInstanceOverridesSchema further down in the same way: singular
        /// here, plural there, each with its own member.
        /// </summary>
        public static SchemaDto IntAutoDimWallInstanceOverrideSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(IntAutoDimWallInstanceOverrideSchema)}");

            var schema = MySchemas.IntAutoDimWallInstanceOverrideSchema();
            return schemaMapper.MapToDto(schema);
        }

        public static SchemaDto AutoDimWallTypeSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(AutoDimWallTypeSchema)}");

            var schema = MySchemas.AutoDimWallTypeSchema();
            return schemaMapper.MapToDto(schema);
        }

        public static SchemaDto AutoDimOpeningTypeSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(AutoDimOpeningTypeSchema)}");

            var schema = MySchemas.AutoDimOpeningTypeSchema();
            return schemaMapper.MapToDto(schema);
        }

        public static SchemaDto AutoDimIntTypeSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(AutoDimIntTypeSchema)}");

            var schema = MySchemas.AutoDimIntTypeSchema();
            return schemaMapper.MapToDto(schema);
        }

        public static SchemaDto ExtOpeningAutoDimConditionSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(ExtOpeningAutoDimConditionSchema)}");

            var schema = MySchemas.ExtOpeningAutoDimConditionSchema();
            return schemaMapper.MapToDto(schema);
        }

        public static SchemaDto InteriorAutoDimLineSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(InteriorAutoDimLineSchema)}");

            var schema = MySchemas.InteriorAutoDimLineSchema();
            return schemaMapper.MapToDto(schema);
        }

        public static SchemaDto ReferencePlaneSubCategorySchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(ReferencePlaneSubCategorySchema)}");

            var schema = MySchemas.ReferencePlaneSubCategorySchema();
            return schemaMapper.MapToDto(schema);
        }

        /// <summary>
        /// The Condition variant. GlobalParameterOptionSchema, further down, calls a separate
        /// member, so the two names are not interchangeable.
        /// </summary>
        public static SchemaDto GlobalParameterOptionConditionSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(GlobalParameterOptionConditionSchema)}");

            var schema = MySchemas.GlobalParameterOptionConditionSchema();
            return schemaMapper.MapToDto(schema);
        }

        /// <summary>
        /// WorksetOptionsSchema, further down, differs only by a trailing s and calls a different
        /// MySchemas member.
        /// </summary>
        public static SchemaDto WorksetOptionSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(WorksetOptionSchema)}");

            var schema = MySchemas.WorksetOptionSchema();
            return schemaMapper.MapToDto(schema);
        }

        /// <summary>
        /// Takes no element. ObjectOptionLabelSchema, further down, is a separate method that
        /// accepts an optional ElementDao and passes it into its own member.
        /// </summary>
        public static SchemaDto ObjectOptionSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(ObjectOptionSchema)}");

            var schema = MySchemas.ObjectOptionSchema();
            return schemaMapper.MapToDto(schema);
        }

        public static SchemaDto FlattenedSheetSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(FlattenedSheetSchema)}");

            var schema = MySchemas.FlattenedSheetSchema();
            return schemaMapper.MapToDto(schema);
        }

        public static SchemaDto SheetsByElementSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(SheetsByElementSchema)}");

            var schema = MySchemas.SheetsByElementSchema();
            return schemaMapper.MapToDto(schema);
        }

        /// <summary>
        /// One of three property methods, alongside PropertyOptionSchema and
        /// PropertyOptionLabelSchema further down. Each calls a separate member, and only the Label
        /// variant takes an element.
        /// </summary>
        public static SchemaDto PropertyOptionConditionSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(PropertyOptionConditionSchema)}");

            var schema = MySchemas.PropertyOptionConditionSchema();
            return schemaMapper.MapToDto(schema);
        }

        public static SchemaDto LinkedFileOptionConditionSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(LinkedFileOptionConditionSchema)}");

            var schema = MySchemas.LinkedFileOptionConditionSchema();
            return schemaMapper.MapToDto(schema);
        }
        
        /// <summary>
        /// The filter-condition member sits apart from the other batch-property methods in the
        /// export region; it follows the same steps as the rest.
        /// </summary>
        public static SchemaDto BatchPropertyOptionFilterConditionSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(BatchPropertyOptionFilterConditionSchema)}");

            var schema = MySchemas.BatchPropertyOptionFilterConditionSchema();
            return schemaMapper.MapToDto(schema);
        }

        public static SchemaDto TextOptionConditionSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(TextOptionConditionSchema)}");

            var schema = MySchemas.TextOptionConditionSchema();
            return schemaMapper.MapToDto(schema);
        }

        public static SchemaDto ScopeBoxOptionConditionSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(ScopeBoxOptionConditionSchema)}");

            var schema = MySchemas.ScopeBoxOptionConditionSchema();
            return schemaMapper.MapToDto(schema);
        }

        public static SchemaDto AutoGenerateCodeSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(AutoGenerateCodeSchema)}");

            var schema = MySchemas.AutoGenerateCodeSchema();
            return schemaMapper.MapToDto(schema);
        }

        public static SchemaDto GarbeRenGlobalSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(GarbeRenGlobalSchema)}");

            var schema = MySchemas.GarbeRenGlobalSchema();
            return schemaMapper.MapToDto(schema);
        }

        public static SchemaDto GarbeRenProjectFolderSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(GarbeRenProjectFolderSchema)}");

            var schema = MySchemas.GarbeRenProjectFolderSchema();
            return schemaMapper.MapToDto(schema);
        }

        /// <summary>
        /// The public name has no suffix, but the call inside goes to the member suffixed
        /// _NewFromRevit2024. A search for callers of the unsuffixed MySchemas member will not lead
        /// here.
        /// </summary>
        public static SchemaDto GarbeRenSolveInPlaceGroupSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(GarbeRenSolveInPlaceGroupSchema)}");

            var schema = MySchemas.GarbeRenSolveInPlaceGroupSchema_NewFromRevit2024();
            return schemaMapper.MapToDto(schema);
        }
        
        public static SchemaDto OptionsBarSolveInPlaceSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(OptionsBarSolveInPlaceSchema)}");

            var schema = MySchemas.OptionsBarSolveInPlaceSchema();
            return schemaMapper.MapToDto(schema);
        }

        public static SchemaDto PurgeAfterSolveSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(PurgeAfterSolveSchema)}");

            var schema = MySchemas.PurgeAfterSolveSchema();
            return schemaMapper.MapToDto(schema);
        }

        /// <summary>
        /// LotJobExportPDFSettingSchema and QcPdfExportSettingSchema, the next two methods, have
        /// similar names but each calls a separate member.
        /// </summary>
        public static SchemaDto LotJobSheetSetSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(LotJobSheetSetSchema)}");

            var schema = MySchemas.LotJobSheetSetSchema();
            return schemaMapper.MapToDto(schema);
        }

        public static SchemaDto LotJobExportPDFSettingSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(LotJobExportPDFSettingSchema)}");

            var schema = MySchemas.LotJobExportPDFSettingSchema();
            return schemaMapper.MapToDto(schema);
        }

        public static SchemaDto QcPdfExportSettingSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(QcPdfExportSettingSchema)}");

            var schema = MySchemas.QcPdfExportSettingSchema();
            return schemaMapper.MapToDto(schema);
        }
        
        /// <summary>
        /// Takes no element. SolveViewSchema, further down, takes an optional ElementDao and calls
        /// a different member.
        /// </summary>
        public static SchemaDto PrimarySolveViewSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(PrimarySolveViewSchema)}");

            var schema = MySchemas.PrimarySolveViewSchema();
            return schemaMapper.MapToDto(schema);
        }
        
        /// <summary>
        /// Follows the same naming rule as the group method. This unsuffixed method reaches the
        /// _NewFromRevit2024 member, while MasterSetViewSchema_Old below reaches the unsuffixed
        /// MySchemas.MasterSetViewSchema. The two call different members, so a caller must pick the
        /// one that matches the schema it expects.
        /// </summary>
        public static SchemaDto MasterSetViewSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(MasterSetViewSchema)}");

            var schema = MySchemas.MasterSetViewSchema_NewFromRevit2024();
            return schemaMapper.MapToDto(schema);
        }
        
        /// <summary>
        /// The suffixes are inverted relative to each other: the public _Old name calls the
        /// MySchemas member that has no suffix.
        /// </summary>
        public static SchemaDto MasterSetViewSchema_Old()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(MasterSetViewSchema_Old)}");

            var schema = MySchemas.MasterSetViewSchema();
            return schemaMapper.MapToDto(schema);
        }

        /// <summary>
        /// No suffix pairing applies here; the public name and the MySchemas member match.
        /// </summary>
        public static SchemaDto MasterSetDataSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(MasterSetDataSchema)}");

            var schema = MySchemas.MasterSetDataSchema();
            return schemaMapper.MapToDto(schema);
        }

        /// <summary>
        /// Same inverted naming as MasterSetViewSchema. This method is distinct from
        /// MasterSetViewMappingSchema further down, and each has its own pair of members.
        /// </summary>
        public static SchemaDto MasterSetViewMapSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(MasterSetViewMapSchema)}");

            var schema = MySchemas.MasterSetViewMapSchema_NewFromRevit2024();
            return schemaMapper.MapToDto(schema);
        }
        
        /// <summary>
        /// Reaches the unsuffixed MySchemas.MasterSetViewMapSchema, mirroring
        /// MasterSetViewSchema_Old.
        /// </summary>
        public static SchemaDto MasterSetViewMapSchema_Old()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(MasterSetViewMapSchema_Old)}");

            var schema = MySchemas.MasterSetViewMapSchema();
            return schemaMapper.MapToDto(schema);
        }

        public static SchemaDto ExportDWGSettingsSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(ExportDWGSettingsSchema)}");

            var schema = MySchemas.ExportDWGSettingsSchema();
            return schemaMapper.MapToDto(schema);
        }

        
        #region Export Schemas
        
        /// <summary>
        /// The region groups methods only visually. Regions have no effect at run time, so moving a
        /// method in or out of it changes nothing, and every method inside follows the same log,
        /// fetch and map steps.
        /// </summary>
        public static SchemaDto OptionSetViewTemplateSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(OptionSetViewTemplateSchema)}");

            var schema = MySchemas.OptionSetViewTemplateSchema();
            return schemaMapper.MapToDto(schema);
        }

        public static SchemaDto OptionSetScopeBoxSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(OptionSetScopeBoxSchema)}");

            var schema = MySchemas.OptionSetScopeBoxSchema();
            return schemaMapper.MapToDto(schema);
        }

        public static SchemaDto OptionLabelTextTypeSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(OptionLabelTextTypeSchema)}");

            var schema = MySchemas.OptionLabelTextTypeSchema();
            return schemaMapper.MapToDto(schema);
        }

        public static SchemaDto OptionLabelLineStyleSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(OptionLabelLineStyleSchema)}");

            var schema = MySchemas.OptionLabelLineStyleSchema();
            return schemaMapper.MapToDto(schema);
        }

        public static SchemaDto IntAutoDimReferenceLineStyleSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(IntAutoDimReferenceLineStyleSchema)}");

            var schema = MySchemas.IntAutoDimReferenceLineStyleSchema();
            return schemaMapper.MapToDto(schema);
        }

        public static SchemaDto IntAutoDimOffsetLineStyleSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(IntAutoDimOffsetLineStyleSchema)}");

            var schema = MySchemas.IntAutoDimOffsetLineStyleSchema();
            return schemaMapper.MapToDto(schema);
        }

        /// <summary>
        /// Plural groups schema, separate from the singular GarbeRenSolveInPlaceGroupSchema. The
        /// unsuffixed public name reaches the _NewFromRevit2024 member.
        /// </summary>
        public static SchemaDto GarbeRenSolveInPlaceGroupsSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(GarbeRenSolveInPlaceGroupsSchema)}");

            var schema = MySchemas.GarbeRenSolveInPlaceGroupsSchema_NewFromRevit2024();
            return schemaMapper.MapToDto(schema);
        }
        
        /// <summary>
        /// Calls the unsuffixed MySchemas.GarbeRenSolveInPlaceGroupsSchema, the counterpart of
        /// GarbeRenSolveInPlaceGroupsSchema above.
        /// </summary>
        public static SchemaDto GarbeRenSolveInPlaceGroupsSchema_Old()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(GarbeRenSolveInPlaceGroupsSchema_Old)}");

            var schema = MySchemas.GarbeRenSolveInPlaceGroupsSchema();
            return schemaMapper.MapToDto(schema);
        }

        /// <summary>
        /// The third pair under the inverted naming rule. It is kept separate from the
        /// MasterSetViewMap pair above, with its own members on both sides.
        /// </summary>
        public static SchemaDto MasterSetViewMappingSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(MasterSetViewMappingSchema)}");

            var schema = MySchemas.MasterSetViewMappingSchema_NewFromRevit2024();
            return schemaMapper.MapToDto(schema);
        }
        
        /// <summary>
        /// Calls the unsuffixed MySchemas.MasterSetViewMappingSchema.
        /// </summary>
        public static SchemaDto MasterSetViewMappingSchema_Old()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(MasterSetViewMappingSchema_Old)}");

            var schema = MySchemas.MasterSetViewMappingSchema();
            return schemaMapper.MapToDto(schema);
        }

        public static SchemaDto ExportViewOptionSetsSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(ExportViewOptionSetsSchema)}");

            var schema = MySchemas.ExportViewOptionSetsSchema();
            return schemaMapper.MapToDto(schema);
        }
        public static SchemaDto SolvedProjectOptionsSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(SolvedProjectOptionsSchema)}");

            var schema = MySchemas.SolvedProjectOptionsSchema();
            return schemaMapper.MapToDto(schema);
        }

        /// <summary>
        /// Plural form. IntAutoDimWallTypeOverrideSchema, earlier, is the singular method and calls
        /// a different member.
        /// </summary>
        public static SchemaDto IntAutoDimWallTypeOverridesSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(IntAutoDimWallTypeOverridesSchema)}");

            var schema = MySchemas.IntAutoDimWallTypeOverridesSchema();
            return schemaMapper.MapToDto(schema);
        }

        /// <summary>
        /// Plural form. It is matched with the singular IntAutoDimWallInstanceOverrideSchema
        /// earlier.
        /// </summary>
        public static SchemaDto IntAutoDimWallInstanceOverridesSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(IntAutoDimWallInstanceOverridesSchema)}");

            var schema = MySchemas.IntAutoDimWallInstanceOverridesSchema();
            return schemaMapper.MapToDto(schema);
        }


        public static SchemaDto ExtAutoDimHideOverallSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(ExtAutoDimHideOverallSchema)}");

            var schema = MySchemas.ExtAutoDimHideOverallSchema();
            return schemaMapper.MapToDto(schema);
        }

        public static SchemaDto ExtOpeningAutoDimSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(ExtOpeningAutoDimSchema)}");

            var schema = MySchemas.ExtOpeningAutoDimSchema();
            return schemaMapper.MapToDto(schema);
        }

        /// <summary>
        /// Calls a separate member from GlobalParameterOptionConditionSchema, earlier.
        /// </summary>
        public static SchemaDto GlobalParameterOptionSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(GlobalParameterOptionSchema)}");

            var schema = MySchemas.GlobalParameterOptionSchema();
            return schemaMapper.MapToDto(schema);
        }
        /// <summary>
        /// Plural form. WorksetOptionSchema, earlier, calls the singular member.
        /// </summary>
        public static SchemaDto WorksetOptionsSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(WorksetOptionsSchema)}");

            var schema = MySchemas.WorksetOptionsSchema();
            return schemaMapper.MapToDto(schema);
        }
        public static SchemaDto TransformOptionSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(TransformOptionSchema)}");

            var schema = MySchemas.TransformOptionSchema();
            return schemaMapper.MapToDto(schema);
        }
        public static SchemaDto PropertyOptionSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(PropertyOptionSchema)}");

            var schema = MySchemas.PropertyOptionSchema();
            return schemaMapper.MapToDto(schema);
        }
        public static SchemaDto LinkedFileOptionSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(LinkedFileOptionSchema)}");

            var schema = MySchemas.LinkedFileOptionSchema();
            return schemaMapper.MapToDto(schema);
        }

        /// <summary>
        /// BatchPropertyOptionsSchema, BatchPropertyOptionSchema, BatchPropertyOptionFilterSchema,
        /// IncludeBatchOptionsSchema and ExcludeBatchOptionsSchema each call the MySchemas member
        /// whose name matches their own.
        /// </summary>
        public static SchemaDto BatchPropertyOptionsSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(BatchPropertyOptionsSchema)}");

            var schema = MySchemas.BatchPropertyOptionsSchema();
            return schemaMapper.MapToDto(schema);
        }

        public static SchemaDto BatchPropertyOptionSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(BatchPropertyOptionSchema)}");

            var schema = MySchemas.BatchPropertyOptionSchema();
            return schemaMapper.MapToDto(schema);
        }

        public static SchemaDto BatchPropertyOptionFilterSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(BatchPropertyOptionFilterSchema)}");

            var schema = MySchemas.BatchPropertyOptionFilterSchema();
            return schemaMapper.MapToDto(schema);
        }

        public static SchemaDto IncludeBatchOptionsSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(IncludeBatchOptionsSchema)}");

            var schema = MySchemas.IncludeBatchOptionsSchema();
            return schemaMapper.MapToDto(schema);
        }

        public static SchemaDto ExcludeBatchOptionsSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(ExcludeBatchOptionsSchema)}");

            var schema = MySchemas.ExcludeBatchOptionsSchema();
            return schemaMapper.MapToDto(schema);
        }

        public static SchemaDto TextOptionSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(TextOptionSchema)}");

            var schema = MySchemas.TextOptionSchema();
            return schemaMapper.MapToDto(schema);
        }
        public static SchemaDto ScopeBoxOptionSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(ScopeBoxOptionSchema)}");

            var schema = MySchemas.ScopeBoxOptionSchema();
            return schemaMapper.MapToDto(schema);
        }

        /// <summary>
        /// The first of the methods that take an optional ElementDao. Its null default lets callers
        /// omit the argument. In that case GetElement is never called and null goes to MySchemas,
        /// so the meaning of an omitted element is decided by the MySchemas member, not here.
        /// </summary>
        public static SchemaDto LotViewSheetSetSchema(ElementDao elem = null)
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(LotViewSheetSetSchema)}");

            // The null-conditional operator runs GetElement only when elem is non-null. If
            // GetElement itself returns null, that null is passed on the same way, so the
            // MySchemas call cannot tell the two cases apart.
            var revitElem = elem?.GetElement();
            // The element goes only to the schema call. Logging and mapping never see it, so the
            // mapper works on the returned Schema alone.
            var schema = MySchemas.LotViewSheetSetSchema(revitElem);
            return schemaMapper.MapToDto(schema);
        }

        /// <summary>
        /// Uses the same unwrap-then-fetch steps as LotViewSheetSetSchema. The unwrapped element is
        /// the only input passed on.
        /// </summary>
        public static SchemaDto SolveViewSchema(ElementDao elem = null)
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(SolveViewSchema)}");

            var revitElem = elem?.GetElement();

            var schema = MySchemas.SolveViewSchema(revitElem);
            return schemaMapper.MapToDto(schema);
        }

        public static SchemaDto ExportViewSchema(ElementDao elem = null)
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(ExportViewSchema)}");

            var revitElem = elem?.GetElement();

            var schema = MySchemas.ExportViewSchema(revitElem);
            return schemaMapper.MapToDto(schema);
        }

        /// <summary>
        /// The FBX and IFC methods each call their own member, separate from ExportViewSchema, and
        /// each receives the same kind of unwrapped element.
        /// </summary>
        public static SchemaDto ExportFBXViewSchema(ElementDao elem = null)
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(ExportFBXViewSchema)}");

            var revitElem = elem?.GetElement();

            var schema = MySchemas.ExportFBXViewSchema(revitElem);
            return schemaMapper.MapToDto(schema);
        }

        public static SchemaDto ExportIFCViewSchema(ElementDao elem = null)
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(ExportIFCViewSchema)}");

            var revitElem = elem?.GetElement();
            
            var schema = MySchemas.ExportIFCViewSchema(revitElem);
            return schemaMapper.MapToDto(schema);
        }
        
        /// <summary>
        /// The Label methods from here through ScopeBoxOptionLabelSchema all take an optional
        /// element. Their Option and Condition counterparts elsewhere in the class take none.
        /// </summary>
        public static SchemaDto ObjectOptionLabelSchema(ElementDao elem = null)
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(ObjectOptionLabelSchema)}");

            var revitElem = elem?.GetElement();
            var schema = MySchemas.ObjectOptionLabelSchema(revitElem);
            return schemaMapper.MapToDto(schema);
        }
        
        public static SchemaDto PropertyOptionLabelSchema(ElementDao elem = null)
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(PropertyOptionLabelSchema)}");

            var revitElem = elem?.GetElement();
            var schema = MySchemas.PropertyOptionLabelSchema(revitElem);
            return schemaMapper.MapToDto(schema);
        }

        public static SchemaDto LinkedFileOptionLabelSchema(ElementDao elem = null)
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(LinkedFileOptionLabelSchema)}");

            var revitElem = elem?.GetElement();
            var schema = MySchemas.LinkedFileOptionLabelSchema(revitElem);
            return schemaMapper.MapToDto(schema);
        }

        public static SchemaDto TextOptionLabelSchema(ElementDao elem = null)
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(TextOptionLabelSchema)}");

            var revitElem = elem?.GetElement();
            var schema = MySchemas.TextOptionLabelSchema(revitElem);
            return schemaMapper.MapToDto(schema);
        }

        public static SchemaDto TransformOptionLabelSchema(ElementDao elem = null)
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(TransformOptionLabelSchema)}");

            var revitElem = elem?.GetElement();
            var schema = MySchemas.TransformOptionLabelSchema(revitElem);
            return schemaMapper.MapToDto(schema);
        }

        /// <summary>
        /// Calls a member separate from ExtOpeningAutoDimSchema and
        /// ExtOpeningAutoDimConditionSchema, and additionally passes the unwrapped element.
        /// </summary>
        public static SchemaDto ExtOpeningAutoDimLabelSchema(ElementDao elem = null)
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(ExtOpeningAutoDimLabelSchema)}");

            var revitElem = elem?.GetElement();
            var schema = MySchemas.ExtOpeningAutoDimLabelSchema(revitElem);
            return schemaMapper.MapToDto(schema);
        }
        
        public static SchemaDto IntAutoDimLineLabelsSchema(ElementDao elem = null)
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(IntAutoDimLineLabelsSchema)}");

            var revitElem = elem?.GetElement();
            var schema = MySchemas.IntAutoDimLineLabelsSchema(revitElem);
            return schemaMapper.MapToDto(schema);
        }

        public static SchemaDto IntAutoDimWallOverrideLabelSchema(ElementDao elem = null)
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(IntAutoDimWallOverrideLabelSchema)}");

            var revitElem = elem?.GetElement();
            var schema = MySchemas.IntAutoDimWallOverrideLabelSchema(revitElem);
            return schemaMapper.MapToDto(schema);
        }
        public static SchemaDto ScopeBoxOptionLabelSchema(ElementDao elem = null)
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(ScopeBoxOptionLabelSchema)}");

            var revitElem = elem?.GetElement();
            var schema = MySchemas.ScopeBoxOptionLabelSchema(revitElem);
            return schemaMapper.MapToDto(schema);
        }

        #endregion

        /// <summary>
        /// Outside the region again; it follows the same three steps as the methods before the
        /// region.
        /// </summary>
        public static SchemaDto AutoDimSpacingSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(AutoDimSpacingSchema)}");

            var schema = MySchemas.AutoDimSpacingSchema();
            return schemaMapper.MapToDto(schema);
        }

        /// <summary>
        /// The Condition counterpart to TransformOptionSchema and TransformOptionLabelSchema. Each
        /// calls a different member, and this one takes no element.
        /// </summary>
        public static SchemaDto TransformOptionConditionSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(TransformOptionConditionSchema)}");

            var schema = MySchemas.TransformOptionConditionSchema();
            return schemaMapper.MapToDto(schema);
        }

        public static SchemaDto ViewSectionMarkerSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(ViewSectionMarkerSchema)}");

            var schema = MySchemas.ViewSectionMarkerSchema();
            return schemaMapper.MapToDto(schema);
        }

        public static SchemaDto AuthoredViewOriginSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(AuthoredViewOriginSchema)}");

            var schema = MySchemas.AuthoredViewOriginSchema();
            return schemaMapper.MapToDto(schema);
        }
        
        public static SchemaDto PipelineAssetSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(PipelineAssetSchema)}");

            // Unlike every other member, this layout is the Pipeline Connect add-in's (PCON.Revit),
            // not this add-in's MySchemas: that add-in writes it when a project is linked to a
            // Pipeline asset. The qualifier keeps name lookup from choosing GarbeRen.Revit.MySchemas.
            var schema = PCON.Revit.MySchemas.PipelineAssetSchema();
            // The shared schemaMapper converts this Schema exactly as it converts the others.
            // Nothing in this method records where the Schema came from before mapping.
            return schemaMapper.MapToDto(schema);
        }
        
        public static SchemaDto RdoConverterSettingsSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(RdoConverterSettingsSchema)}");

            var schema = MySchemas.RdoConverterSettingsSchema();
            return schemaMapper.MapToDto(schema);
        }

        public static SchemaDto GarbeRenTableSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(GarbeRenTableSchema)}");

            var schema = MySchemas.GarbeRenTableSchema();
            return schemaMapper.MapToDto(schema);
        }

        /// <summary>
        /// VillageGridSettingsSchema and VillageQuadrantDataSchema, the next method, call separate
        /// members.
        /// </summary>
        public static SchemaDto VillageGridSettingsSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(VillageGridSettingsSchema)}");

            var schema = MySchemas.VillageGridSettingsSchema();
            return schemaMapper.MapToDto(schema);
        }

        public static SchemaDto VillageQuadrantDataSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(VillageQuadrantDataSchema)}");

            var schema = MySchemas.VillageQuadrantDataSchema();
            return schemaMapper.MapToDto(schema);
        }

        /// <summary>
        /// A new schema method added after this one should repeat the same three steps, with both
        /// nameof arguments naming the new method, so its log entries stay distinguishable.
        /// </summary>
        public static SchemaDto MultiFamilySolveDataSchema()
        {
            Logger.LogDebug($"{nameof(SchemaProvider)}.{nameof(MultiFamilySolveDataSchema)}");

            var schema = MySchemas.MultiFamilySolveDataSchema();
            return schemaMapper.MapToDto(schema);
        }
    }
}
