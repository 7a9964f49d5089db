/*
 * Gives each stored-data layout its own static method that returns it as a SchemaDto. The class
 * keeps no state of its own apart from the static mapper field, and none of its methods catches
 * exceptions, so a failure in MySchemas or in the mapper reaches the caller as thrown. Most
 * project-level methods take no arguments and call the MySchemas method with exactly their own
 * name. A few wrappers are paired instead with a differently suffixed MySchemas method, as their
 * own summaries describe. Methods that take an optional ElementDao unwrap it with GetElement and
 * pass the result, which may be null, to MySchemas.
 */
using Autodesk.Revit.DB.ExtensibleStorage;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using ZENRERO.Revit;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Static front over MySchemas that gives the rest of the add-in each stored-data layout as a
    /// SchemaDto. Every method follows the same three steps: log the request, build the Revit
    /// Schema through MySchemas, then convert it with the shared mapper. A new layout should follow
    /// the same pattern so the debug log stays complete.
    /// </summary>
    public class SchemaProvider
    {
        /// <summary>
        /// Runs once, when the class is first used, and every method below maps through this one
        /// instance. The field is public and not readonly, so replacing it from outside changes the
        /// output of every method here, including calls already in progress on other threads.
        /// </summary>
        public static IMapper<Schema, SchemaDto> schemaMapper = MapperFactory.GetSchemaMapper();

        #region Project Schemas
        /// <summary>
        /// Project-level wrappers take no arguments, so nothing from the caller shapes the returned
        /// layout. Which layout comes back depends only on which MySchemas method is called and on
        /// the current mapper.
        /// </summary>
        public static SchemaDto IntAutoDimWallModeSchema()
        {
            // The local only supplies text for the log line. The layout that gets built is chosen
            // solely by the MySchemas call below, so editing this string changes the log and
            // nothing else.
            string item = "IntAutoDimWallModeSchema";
            // The log entry is written before the layout is built, so if MySchemas or the mapper
            // throws, the log still names the layout requested. For example, it reads
            // "SchemaProvider.IntAutoDimWallModeSchema". Each method passes in its own name as a
            // literal, so renaming a method does not change what gets logged.
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            // If MySchemas throws here, the mapper never runs. No try or catch surrounds this
            // call, so the exception leaves the method as it was thrown.
            var schemaObj = MySchemas.IntAutoDimWallModeSchema();

            // The return value is whatever the mapper produces from the Schema. This method adds
            // no null check and no caching, so each call builds and maps the layout again.
            return schemaMapper.MapToDto(schemaObj);
        }

        /// <summary>
        /// This is the first of three HideDimensions wrappers (Int, ExtOpg, ExtWall). Each calls
        /// its own MySchemas method, so calling the wrong prefix returns another method's layout
        /// without any error.
        /// </summary>
        public static SchemaDto IntAutoDimHideDimensionsSchema()
        {
            string item = "IntAutoDimHideDimensionsSchema";
            // Because the class part comes from nameof, it follows a class rename, while the
            // literal item text does not. This line writes
            // SchemaProvider.IntAutoDimHideDimensionsSchema.
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.IntAutoDimHideDimensionsSchema();

            // When the mapper is SchemaMapper, a null Schema from MySchemas throws
            // ArgumentNullException here. With that mapper, this method never returns a null DTO.
            return schemaMapper.MapToDto(schemaObj);
        }

        /// <summary>
        /// The ExtOpg prefix is used only by the hide and relocate wrappers.
        /// ExtOpeningAutoDimSchema and its relatives further down call other MySchemas methods.
        /// </summary>
        public static SchemaDto ExtOpgAutoDimHideDimensionsSchema()
        {
            string item = "ExtOpgAutoDimHideDimensionsSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.ExtOpgAutoDimHideDimensionsSchema();

            // The DTO is handed back unchanged. Callers that edit it change only their copy of the
            // data, not the Revit Schema it was built from.
            return schemaMapper.MapToDto(schemaObj);
        }

        /// <summary>
        /// This is the exterior-wall member of the hide group. It pairs with
        /// ExtWallAutoDimRelocateDimensionsSchema in the same way the Int and ExtOpg wrappers pair
        /// up.
        /// </summary>
        public static SchemaDto ExtWallAutoDimHideDimensionsSchema()
        {
            string item = "ExtWallAutoDimHideDimensionsSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.ExtWallAutoDimHideDimensionsSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        /// <summary>
        /// This starts the three RelocateDimensions wrappers, which mirror the HideDimensions group
        /// prefix by prefix: Int, then ExtOpg, then ExtWall.
        /// </summary>
        public static SchemaDto IntAutoDimRelocateDimensionsSchema()
        {
            string item = "IntAutoDimRelocateDimensionsSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.IntAutoDimRelocateDimensionsSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        public static SchemaDto ExtOpgAutoDimRelocateDimensionsSchema()
        {
            string item = "ExtOpgAutoDimRelocateDimensionsSchema";
            // This logs SchemaProvider.ExtOpgAutoDimRelocateDimensionsSchema, which differs from
            // the hide entry only in the verb, so searches of the log should include the whole
            // name.
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.ExtOpgAutoDimRelocateDimensionsSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        public static SchemaDto ExtWallAutoDimRelocateDimensionsSchema()
        {
            string item = "ExtWallAutoDimRelocateDimensionsSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            // The MySchemas method name matches this wrapper's name exactly, as it does for all
            // three relocate wrappers.
            var schemaObj = MySchemas.ExtWallAutoDimRelocateDimensionsSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        /// <summary>
        /// The singular Override layout is separate from IntAutoDimWallTypeOverridesSchema further
        /// down. The two names differ only by the trailing "s".
        /// </summary>
        public static SchemaDto IntAutoDimWallTypeOverrideSchema()
        {
            // The logged name ends in Override, without the s. That tells this layout apart in the
            // log from the plural IntAutoDimWallTypeOverridesSchema.
            string item = "IntAutoDimWallTypeOverrideSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.IntAutoDimWallTypeOverrideSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        /// <summary>
        /// The singular layout is separate from IntAutoDimWallInstanceOverridesSchema further down.
        /// </summary>
        public static SchemaDto IntAutoDimWallInstanceOverrideSchema()
        {
            string item = "IntAutoDimWallInstanceOverrideSchema";
            // This logs the singular instance name. The plural
            // IntAutoDimWallInstanceOverridesSchema writes its own, longer entry.
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.IntAutoDimWallInstanceOverrideSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        /// <summary>
        /// AutoDimWallTypeSchema, AutoDimOpeningTypeSchema and AutoDimIntTypeSchema differ only in
        /// the middle word. Each calls the MySchemas method that carries exactly its own name.
        /// </summary>
        public static SchemaDto AutoDimWallTypeSchema()
        {
            string item = "AutoDimWallTypeSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.AutoDimWallTypeSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        public static SchemaDto AutoDimOpeningTypeSchema()
        {
            string item = "AutoDimOpeningTypeSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            // The opening-type layout is built with no element, unlike the label layouts in the
            // element region that take an ElementDao.
            var schemaObj = MySchemas.AutoDimOpeningTypeSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        public static SchemaDto AutoDimIntTypeSchema()
        {
            string item = "AutoDimIntTypeSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            // The Int in this name comes before Type, while the IntAutoDim wrappers start with
            // Int. Both orders occur, so copy the exact name when calling.
            var schemaObj = MySchemas.AutoDimIntTypeSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        /// <summary>
        /// This condition layout for exterior openings is separate from ExtOpeningAutoDimSchema and
        /// ExtOpeningAutoDimLabelSchema further down, each of which calls a different MySchemas
        /// method.
        /// </summary>
        public static SchemaDto ExtOpeningAutoDimConditionSchema()
        {
            string item = "ExtOpeningAutoDimConditionSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.ExtOpeningAutoDimConditionSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        /// <summary>
        /// This calls a MySchemas method that takes no element. The related
        /// IntAutoDimLineLabelsSchema in the element region takes an ElementDao.
        /// </summary>
        public static SchemaDto InteriorAutoDimLineSchema()
        {
            string item = "InteriorAutoDimLineSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.InteriorAutoDimLineSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        public static SchemaDto ReferencePlaneSubCategorySchema()
        {
            string item = "ReferencePlaneSubCategorySchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            // This returns the reference-plane subcategory layout through the same log, build and
            // map path, with no extra arguments or checks.
            var schemaObj = MySchemas.ReferencePlaneSubCategorySchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        /// <summary>
        /// Each Condition wrapper here (GlobalParameter, Property, LinkedFile,
        /// BatchPropertyOptionFilter, Text, ScopeBox, Transform) has a plain Option counterpart
        /// elsewhere in this class. The two halves of each pair call different MySchemas methods.
        /// </summary>
        public static SchemaDto GlobalParameterOptionConditionSchema()
        {
            string item = "GlobalParameterOptionConditionSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.GlobalParameterOptionConditionSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        /// <summary>
        /// WorksetOptionSchema and WorksetOptionsSchema further down call different MySchemas
        /// methods.
        /// </summary>
        public static SchemaDto WorksetOptionSchema()
        {
            // This logs the singular WorksetOptionSchema. The plural wrapper writes
            // WorksetOptionsSchema, so the two can be told apart in the log only by the s.
            string item = "WorksetOptionSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.WorksetOptionSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        /// <summary>
        /// ObjectOptionSchema has no Condition counterpart in this class. Its only relative is
        /// ObjectOptionLabelSchema in the element region, which takes an ElementDao.
        /// </summary>
        public static SchemaDto ObjectOptionSchema()
        {
            string item = "ObjectOptionSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.ObjectOptionSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        /// <summary>
        /// This is a plain project-level call with no arguments. FlattenedSheetSchema has no
        /// suffixed variants or labels here.
        /// </summary>
        public static SchemaDto FlattenedSheetSchema()
        {
            string item = "FlattenedSheetSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.FlattenedSheetSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        /// <summary>
        /// SheetsByElementSchema takes no element despite its name. It sits in the project region
        /// and passes nothing to MySchemas.
        /// </summary>
        public static SchemaDto SheetsByElementSchema()
        {
            string item = "SheetsByElementSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.SheetsByElementSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        /// <summary>
        /// This is the condition half of the Property pair. PropertyOptionSchema and
        /// PropertyOptionLabelSchema are further down.
        /// </summary>
        public static SchemaDto PropertyOptionConditionSchema()
        {
            string item = "PropertyOptionConditionSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.PropertyOptionConditionSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        /// <summary>
        /// This is the condition half of the LinkedFile pair. The label variant in the element
        /// region takes an ElementDao.
        /// </summary>
        public static SchemaDto LinkedFileOptionConditionSchema()
        {
            string item = "LinkedFileOptionConditionSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.LinkedFileOptionConditionSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        /// <summary>
        /// This condition wrapper pairs with BatchPropertyOptionFilterSchema, not with
        /// BatchPropertyOptionSchema. The filter and option wrappers call different MySchemas
        /// methods.
        /// </summary>
        public static SchemaDto BatchPropertyOptionFilterConditionSchema()
        {
            string item = "BatchPropertyOptionFilterConditionSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.BatchPropertyOptionFilterConditionSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        /// <summary>
        /// This is the condition half of the Text pair. TextOptionSchema and TextOptionLabelSchema
        /// complete the set.
        /// </summary>
        public static SchemaDto TextOptionConditionSchema()
        {
            string item = "TextOptionConditionSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.TextOptionConditionSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        /// <summary>
        /// This is the condition half of the ScopeBox pair. ScopeBoxOptionSchema and
        /// ScopeBoxOptionLabelSchema call other MySchemas methods.
        /// </summary>
        public static SchemaDto ScopeBoxOptionConditionSchema()
        {
            string item = "ScopeBoxOptionConditionSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.ScopeBoxOptionConditionSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        /// <summary>
        /// This is a plain project-level wrapper. The DTO it returns carries whatever name, access
        /// levels and fields MySchemas gave the Schema.
        /// </summary>
        public static SchemaDto AutoGenerateCodeSchema()
        {
            string item = "AutoGenerateCodeSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.AutoGenerateCodeSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        /// <summary>
        /// The global and project-folder layouts go through exactly the same path as the other
        /// layouts. Nothing in this class treats them differently.
        /// </summary>
        public static SchemaDto GarbeRenGlobalSchema()
        {
            string item = "GarbeRenGlobalSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.GarbeRenGlobalSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        public static SchemaDto GarbeRenProjectFolderSchema()
        {
            string item = "GarbeRenProjectFolderSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.GarbeRenProjectFolderSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        /// <summary>
        /// The method without a suffix returns the layout built by MySchemas' _NewFromRevit2024
        /// variant, not the one with the same name. Keep this pairing when adding layouts or
        /// changing MySchemas.
        /// </summary>
        public static SchemaDto GarbeRenSolveInPlaceGroupSchema()
        {
            // The logged name has no suffix, so the log does not show which MySchemas builder ran.
            // Check the call below when tracing which layout was returned.
            string item = "GarbeRenSolveInPlaceGroupSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.GarbeRenSolveInPlaceGroupSchema_NewFromRevit2024();

            return schemaMapper.MapToDto(schemaObj);
        }

        /// <summary>
        /// OptionsBarSolveInPlaceSchema and PurgeAfterSolveSchema call plain MySchemas methods.
        /// Neither has a suffixed variant in this class.
        /// </summary>
        public static SchemaDto OptionsBarSolveInPlaceSchema()
        {
            string item = "OptionsBarSolveInPlaceSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.OptionsBarSolveInPlaceSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        public static SchemaDto PurgeAfterSolveSchema()
        {
            string item = "PurgeAfterSolveSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            // A failure to build this layout surfaces as an exception from MySchemas, after the
            // log entry for PurgeAfterSolveSchema has been written.
            var schemaObj = MySchemas.PurgeAfterSolveSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        /// <summary>
        /// LotJobSheetSetSchema takes no element. The related LotViewSheetSetSchema in the element
        /// region takes an optional ElementDao.
        /// </summary>
        public static SchemaDto LotJobSheetSetSchema()
        {
            string item = "LotJobSheetSetSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.LotJobSheetSetSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        public static SchemaDto LotJobExportPDFSettingSchema()
        {
            // PDF is upper case here but Pdf in QcPdfExportSettingSchema. Each item literal copies
            // its method's casing exactly, so log searches should match case.
            string item = "LotJobExportPDFSettingSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.LotJobExportPDFSettingSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        public static SchemaDto QcPdfExportSettingSchema()
        {
            string item = "QcPdfExportSettingSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.QcPdfExportSettingSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        /// <summary>
        /// PrimarySolveViewSchema takes no element, unlike SolveViewSchema in the element region,
        /// which passes an element to a different MySchemas method.
        /// </summary>
        public static SchemaDto PrimarySolveViewSchema()
        {
            string item = "PrimarySolveViewSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.PrimarySolveViewSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        /// <summary>
        /// Same pattern: the plain name returns the _NewFromRevit2024 layout, and
        /// MasterSetViewSchema_Old returns MySchemas.MasterSetViewSchema.
        /// </summary>
        public static SchemaDto MasterSetViewSchema()
        {
            string item = "MasterSetViewSchema";
            // This logs the plain name MasterSetViewSchema even though the builder called is the
            // suffixed MySchemas method.
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.MasterSetViewSchema_NewFromRevit2024();

            return schemaMapper.MapToDto(schemaObj);
        }

        /// <summary>
        /// "_Old" here maps to the unsuffixed MySchemas method. Swapping the two wrappers would
        /// return the other layout to every caller.
        /// </summary>
        public static SchemaDto MasterSetViewSchema_Old()
        {
            // This logs the _Old name while calling the unsuffixed MySchemas method. The log
            // therefore names the wrapper, not the builder.
            string item = "MasterSetViewSchema_Old";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.MasterSetViewSchema();

            return schemaMapper.MapToDto(schemaObj);
        }


        /// <summary>
        /// MasterSetDataSchema has a single wrapper. Unlike its MasterSetView neighbours, it has no
        /// _Old twin and calls the MySchemas method with its own name.
        /// </summary>
        public static SchemaDto MasterSetDataSchema()
        {
            string item = "MasterSetDataSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.MasterSetDataSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        /// <summary>
        /// The plain name returns the _NewFromRevit2024 layout. The _Old wrapper below returns the
        /// unsuffixed one.
        /// </summary>
        public static SchemaDto MasterSetViewMapSchema()
        {
            string item = "MasterSetViewMapSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.MasterSetViewMapSchema_NewFromRevit2024();

            return schemaMapper.MapToDto(schemaObj);
        }

        public static SchemaDto MasterSetViewMapSchema_Old()
        {
            // The _Old suffix in the log marks this wrapper. The layout itself comes from
            // MySchemas.MasterSetViewMapSchema, which has no suffix.
            string item = "MasterSetViewMapSchema_Old";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.MasterSetViewMapSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        /// <summary>
        /// This is a plain wrapper for the DWG export settings layout, with no variants or element
        /// argument.
        /// </summary>
        public static SchemaDto ExportDWGSettingsSchema()
        {
            string item = "ExportDWGSettingsSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.ExportDWGSettingsSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        /// <summary>
        /// OptionSetViewTemplateSchema and OptionSetScopeBoxSchema are adjacent and each calls its
        /// own MySchemas method.
        /// </summary>
        public static SchemaDto OptionSetViewTemplateSchema()
        {
            string item = "OptionSetViewTemplateSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.OptionSetViewTemplateSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        public static SchemaDto OptionSetScopeBoxSchema()
        {
            string item = "OptionSetScopeBoxSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.OptionSetScopeBoxSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        /// <summary>
        /// OptionLabelTextTypeSchema and OptionLabelLineStyleSchema are separate layouts. Neither
        /// takes an element, although the other label wrappers in the element region do.
        /// </summary>
        public static SchemaDto OptionLabelTextTypeSchema()
        {
            string item = "OptionLabelTextTypeSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.OptionLabelTextTypeSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        public static SchemaDto OptionLabelLineStyleSchema()
        {
            string item = "OptionLabelLineStyleSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.OptionLabelLineStyleSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        /// <summary>
        /// This is the first of two interior line-style layouts. IntAutoDimOffsetLineStyleSchema
        /// just below calls a different MySchemas method.
        /// </summary>
        public static SchemaDto IntAutoDimReferenceLineStyleSchema()
        {
            string item = "IntAutoDimReferenceLineStyleSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.IntAutoDimReferenceLineStyleSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        public static SchemaDto IntAutoDimOffsetLineStyleSchema()
        {
            string item = "IntAutoDimOffsetLineStyleSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            // This builds the offset line-style layout, which is separate from the reference
            // line-style layout above.
            var schemaObj = MySchemas.IntAutoDimOffsetLineStyleSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        /// <summary>
        /// Note the plural Groups: this is a separate layout from GarbeRenSolveInPlaceGroupSchema
        /// above. It also returns the _NewFromRevit2024 variant, and the _Old wrapper returns the
        /// unsuffixed one.
        /// </summary>
        public static SchemaDto GarbeRenSolveInPlaceGroupsSchema()
        {
            string item = "GarbeRenSolveInPlaceGroupsSchema";
            // This logs the plural Groups name without a suffix, although the suffixed MySchemas
            // builder is the one that runs.
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.GarbeRenSolveInPlaceGroupsSchema_NewFromRevit2024();

            return schemaMapper.MapToDto(schemaObj);
        }

        public static SchemaDto GarbeRenSolveInPlaceGroupsSchema_Old()
        {
            string item = "GarbeRenSolveInPlaceGroupsSchema_Old";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            // This calls the unsuffixed plural builder. The singular
            // GarbeRenSolveInPlaceGroupSchema has no _Old wrapper in this class.
            var schemaObj = MySchemas.GarbeRenSolveInPlaceGroupsSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        /// <summary>
        /// The plain name returns the _NewFromRevit2024 layout. MasterSetViewMappingSchema_Old
        /// returns the unsuffixed one.
        /// </summary>
        public static SchemaDto MasterSetViewMappingSchema()
        {
            string item = "MasterSetViewMappingSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            // Mapping and ViewMap are different wrappers over different MySchemas methods, both
            // following the plain-name-to-suffixed-builder pairing.
            var schemaObj = MySchemas.MasterSetViewMappingSchema_NewFromRevit2024();

            return schemaMapper.MapToDto(schemaObj);
        }

        public static SchemaDto MasterSetViewMappingSchema_Old()
        {
            string item = "MasterSetViewMappingSchema_Old";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            // This is the _Old wrapper for the Mapping layout and calls
            // MySchemas.MasterSetViewMappingSchema directly.
            var schemaObj = MySchemas.MasterSetViewMappingSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        /// <summary>
        /// ExportViewOptionSetsSchema takes no element. ExportViewSchema in the element region is a
        /// different method.
        /// </summary>
        public static SchemaDto ExportViewOptionSetsSchema()
        {
            string item = "ExportViewOptionSetsSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.ExportViewOptionSetsSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        /// <summary>
        /// This is a plain project-level wrapper for the solved project options layout.
        /// </summary>
        public static SchemaDto SolvedProjectOptionsSchema()
        {
            string item = "SolvedProjectOptionsSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.SolvedProjectOptionsSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        public static SchemaDto IntAutoDimWallTypeOverridesSchema()
        {
            // The trailing s in the logged name is what tells this layout apart from
            // IntAutoDimWallTypeOverrideSchema in the log.
            string item = "IntAutoDimWallTypeOverridesSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.IntAutoDimWallTypeOverridesSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        public static SchemaDto IntAutoDimWallInstanceOverridesSchema()
        {
            // This is the plural instance-override layout. The singular
            // IntAutoDimWallInstanceOverrideSchema near the top calls a different MySchemas
            // method.
            string item = "IntAutoDimWallInstanceOverridesSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.IntAutoDimWallInstanceOverridesSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        /// <summary>
        /// This is the only HideOverall wrapper. It uses the ExtAutoDim prefix, without Opg or
        /// Wall.
        /// </summary>
        public static SchemaDto ExtAutoDimHideOverallSchema()
        {
            string item = "ExtAutoDimHideOverallSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.ExtAutoDimHideOverallSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        /// <summary>
        /// This is the plain exterior-opening layout. The condition and label wrappers call their
        /// own MySchemas methods.
        /// </summary>
        public static SchemaDto ExtOpeningAutoDimSchema()
        {
            string item = "ExtOpeningAutoDimSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.ExtOpeningAutoDimSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        /// <summary>
        /// This is the option half of the GlobalParameter pair. The condition half is further up,
        /// and no label wrapper exists here.
        /// </summary>
        public static SchemaDto GlobalParameterOptionSchema()
        {
            string item = "GlobalParameterOptionSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.GlobalParameterOptionSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        /// <summary>
        /// The workset layouts have no Condition or Label wrapper in this class, unlike most Option
        /// layouts.
        /// </summary>
        public static SchemaDto WorksetOptionsSchema()
        {
            string item = "WorksetOptionsSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.WorksetOptionsSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        /// <summary>
        /// Transform has three wrappers: this one, TransformOptionLabelSchema, which takes an
        /// element, and TransformOptionConditionSchema, which sits in the element region but takes
        /// none.
        /// </summary>
        public static SchemaDto TransformOptionSchema()
        {
            string item = "TransformOptionSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.TransformOptionSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        /// <summary>
        /// This is the option half of the Property set. Each of the three Property wrappers calls
        /// its own MySchemas method.
        /// </summary>
        public static SchemaDto PropertyOptionSchema()
        {
            string item = "PropertyOptionSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.PropertyOptionSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        /// <summary>
        /// This is the option half of the LinkedFile set. It takes no element, unlike
        /// LinkedFileOptionLabelSchema.
        /// </summary>
        public static SchemaDto LinkedFileOptionSchema()
        {
            string item = "LinkedFileOptionSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.LinkedFileOptionSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        /// <summary>
        /// BatchPropertyOptionsSchema and BatchPropertyOptionSchema just below call different
        /// MySchemas methods.
        /// </summary>
        public static SchemaDto BatchPropertyOptionsSchema()
        {
            string item = "BatchPropertyOptionsSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.BatchPropertyOptionsSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        public static SchemaDto BatchPropertyOptionSchema()
        {
            // This logs BatchPropertyOptionSchema without the s, so the singular and plural batch
            // layouts write different log entries.
            string item = "BatchPropertyOptionSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.BatchPropertyOptionSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        /// <summary>
        /// This is the filter layout that pairs with BatchPropertyOptionFilterConditionSchema
        /// above.
        /// </summary>
        public static SchemaDto BatchPropertyOptionFilterSchema()
        {
            string item = "BatchPropertyOptionFilterSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.BatchPropertyOptionFilterSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        /// <summary>
        /// Include and Exclude are separate MySchemas calls. Swapping them would hand each caller
        /// the other's layout with no error.
        /// </summary>
        public static SchemaDto IncludeBatchOptionsSchema()
        {
            string item = "IncludeBatchOptionsSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.IncludeBatchOptionsSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        public static SchemaDto ExcludeBatchOptionsSchema()
        {
            string item = "ExcludeBatchOptionsSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.ExcludeBatchOptionsSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        /// <summary>
        /// This is the option half of the Text set, built with no element.
        /// </summary>
        public static SchemaDto TextOptionSchema()
        {
            string item = "TextOptionSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.TextOptionSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        /// <summary>
        /// This is the option half of the ScopeBox set and the last wrapper in the project region.
        /// </summary>
        public static SchemaDto ScopeBoxOptionSchema()
        {
            string item = "ScopeBoxOptionSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.ScopeBoxOptionSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        #endregion

        #region Element Schemas
        /// <summary>
        /// Fetches the layout for one drawing element. elem is optional, so callers may pass
        /// nothing, and the call still goes through with a null element.
        /// </summary>
        public static SchemaDto LotViewSheetSetSchema(ElementDao? elem = null)
        {
            // The log line is written even when elem is null, so a log entry alone does not show
            // whether an element was passed.
            string item = "LotViewSheetSetSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            // The null-conditional keeps a missing elem from throwing here. A null elem gives a
            // null element, not an exception.
            var element = elem?.GetElement();
            // The null-forgiving operator only silences the compiler. When elem is null, or
            // GetElement returns null, MySchemas.LotViewSheetSetSchema receives null, and what
            // happens next depends on that method. The same holds for every element-schema method
            // in this region.
            var schemaObj = MySchemas.LotViewSheetSetSchema(element!);

            // The mapper is given only the Schema, never the element, so nothing about the element
            // reaches the DTO except through the Schema that MySchemas built.
            return schemaMapper.MapToDto(schemaObj);
        }

        public static SchemaDto SolveViewSchema(ElementDao? elem = null)
        {
            string item = "SolveViewSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            // For example, SolveViewSchema() with no argument passes null on, and
            // SolveViewSchema(dao) passes whatever dao.GetElement() returns, which may also be
            // null.
            var element = elem?.GetElement();
            var schemaObj = MySchemas.SolveViewSchema(element!);

            return schemaMapper.MapToDto(schemaObj);
        }

        public static SchemaDto ExportViewSchema(ElementDao? elem = null)
        {
            string item = "ExportViewSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            // ExportViewSchema, ExportFBXViewSchema and ExportIFCViewSchema share this element
            // path and differ only in the MySchemas method they call.
            var element = elem?.GetElement();
            var schemaObj = MySchemas.ExportViewSchema(element!);

            return schemaMapper.MapToDto(schemaObj);
        }

        public static SchemaDto ExportFBXViewSchema(ElementDao? elem = null)
        {
            string item = "ExportFBXViewSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            // GetElement is called on every non-null elem, so its cost and any exception it throws
            // occur on each call of this method.
            var element = elem?.GetElement();
            var schemaObj = MySchemas.ExportFBXViewSchema(element!);

            return schemaMapper.MapToDto(schemaObj);
        }

        public static SchemaDto ExportIFCViewSchema(ElementDao? elem = null)
        {
            string item = "ExportIFCViewSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            // This is the IFC member of the export trio. The element handling is the same as for
            // the FBX and plain export wrappers.
            var element = elem?.GetElement();
            var schemaObj = MySchemas.ExportIFCViewSchema(element!);

            return schemaMapper.MapToDto(schemaObj);
        }

        public static SchemaDto ObjectOptionLabelSchema(ElementDao? elem = null)
        {
            string item = "ObjectOptionLabelSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            // This is the label counterpart of ObjectOptionSchema. It forwards the element to
            // MySchemas rather than calling it without one.
            var element = elem?.GetElement();
            var schemaObj = MySchemas.ObjectOptionLabelSchema(element!);

            return schemaMapper.MapToDto(schemaObj);
        }

        public static SchemaDto PropertyOptionLabelSchema(ElementDao? elem = null)
        {
            string item = "PropertyOptionLabelSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            // The element forwarded here is the only argument that distinguishes this call from
            // the project-level PropertyOptionSchema.
            var element = elem?.GetElement();
            var schemaObj = MySchemas.PropertyOptionLabelSchema(element!);

            return schemaMapper.MapToDto(schemaObj);
        }

        public static SchemaDto LinkedFileOptionLabelSchema(ElementDao? elem = null)
        {
            string item = "LinkedFileOptionLabelSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            // This forwards the linked-file label element. A null elem still reaches MySchemas as
            // a null argument.
            var element = elem?.GetElement();
            var schemaObj = MySchemas.LinkedFileOptionLabelSchema(element!);

            return schemaMapper.MapToDto(schemaObj);
        }

        public static SchemaDto TextOptionLabelSchema(ElementDao? elem = null)
        {
            string item = "TextOptionLabelSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            // Same unwrap and forward as the other label wrappers. Only the MySchemas method
            // called differs.
            var element = elem?.GetElement();
            var schemaObj = MySchemas.TextOptionLabelSchema(element!);

            return schemaMapper.MapToDto(schemaObj);
        }

        public static SchemaDto TransformOptionLabelSchema(ElementDao? elem = null)
        {
            string item = "TransformOptionLabelSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            // This label wrapper takes an element, while TransformOptionConditionSchema further
            // down calls MySchemas without one.
            var element = elem?.GetElement();
            var schemaObj = MySchemas.TransformOptionLabelSchema(element!);

            return schemaMapper.MapToDto(schemaObj);
        }

        public static SchemaDto ExtOpeningAutoDimLabelSchema(ElementDao? elem = null)
        {
            string item = "ExtOpeningAutoDimLabelSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            // This passes the element to the exterior-opening label builder. The ExtOpening
            // condition and plain wrappers take none.
            var element = elem?.GetElement();
            var schemaObj = MySchemas.ExtOpeningAutoDimLabelSchema(element!);

            return schemaMapper.MapToDto(schemaObj);
        }

        public static SchemaDto IntAutoDimLineLabelsSchema(ElementDao? elem = null)
        {
            string item = "IntAutoDimLineLabelsSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            // The plural Labels in this name is part of the MySchemas method called, so copy it
            // exactly.
            var element = elem?.GetElement();
            var schemaObj = MySchemas.IntAutoDimLineLabelsSchema(element!);

            return schemaMapper.MapToDto(schemaObj);
        }

        public static SchemaDto IntAutoDimWallOverrideLabelSchema(ElementDao? elem = null)
        {
            string item = "IntAutoDimWallOverrideLabelSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            // There is one override label wrapper for walls, separate from the type and instance
            // override layouts in the project region.
            var element = elem?.GetElement();
            var schemaObj = MySchemas.IntAutoDimWallOverrideLabelSchema(element!);

            return schemaMapper.MapToDto(schemaObj);
        }

        public static SchemaDto ScopeBoxOptionLabelSchema(ElementDao? elem = null)
        {
            string item = "ScopeBoxOptionLabelSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            // This is the last method that takes an element. ScopeBoxOptionLabelSchema forwards it
            // exactly as the other label wrappers do.
            var element = elem?.GetElement();
            var schemaObj = MySchemas.ScopeBoxOptionLabelSchema(element!);

            return schemaMapper.MapToDto(schemaObj);
        }

        /// <summary>
        /// This method sits in the element region but takes no element and calls MySchemas without
        /// one, like the project-level methods. The same applies to every method below it.
        /// </summary>
        public static SchemaDto AutoDimSpacingSchema()
        {
            string item = "AutoDimSpacingSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            // No element is passed here, so this call behaves like the project-level wrappers,
            // whatever region it sits in.
            var schemaObj = MySchemas.AutoDimSpacingSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        public static SchemaDto TransformOptionConditionSchema()
        {
            string item = "TransformOptionConditionSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            // This is the condition half of the Transform set, called without an element.
            var schemaObj = MySchemas.TransformOptionConditionSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        public static SchemaDto ViewSectionMarkerSchema()
        {
            string item = "ViewSectionMarkerSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            // This builds the section-marker layout with no element argument, through the same
            // log, build and map steps.
            var schemaObj = MySchemas.ViewSectionMarkerSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        public static SchemaDto AuthoredViewOriginSchema()
        {
            string item = "AuthoredViewOriginSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            // This is a plain wrapper for the authored view origin layout.
            var schemaObj = MySchemas.AuthoredViewOriginSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        public static SchemaDto PipelineAssetSchema()
        {
            string item = "PipelineAssetSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            // Fully qualified to make the MySchemas type explicit. The using directive for
            // ZENRERO.Revit already brings that namespace into scope for the other calls.
            var schemaObj = ZENRERO.Revit.MySchemas.PipelineAssetSchema();

            // The qualified name changes only how MySchemas is spelled. The result is mapped
            // exactly as elsewhere.
            return schemaMapper.MapToDto(schemaObj);
        }

        public static SchemaDto RdoConverterSettingsSchema()
        {
            string item = "RdoConverterSettingsSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            // This is a plain wrapper for the converter settings layout, with no element and no
            // variants.
            var schemaObj = MySchemas.RdoConverterSettingsSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        public static SchemaDto GarbeRenTableSchema()
        {
            string item = "GarbeRenTableSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            // The table layout goes through the same path as every other layout, with nothing
            // specific to tables in this class.
            var schemaObj = MySchemas.GarbeRenTableSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        public static SchemaDto VillageGridSettingsSchema()
        {
            string item = "VillageGridSettingsSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            // VillageGridSettingsSchema and VillageQuadrantDataSchema are adjacent but call
            // separate MySchemas methods.
            var schemaObj = MySchemas.VillageGridSettingsSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        public static SchemaDto VillageQuadrantDataSchema()
        {
            string item = "VillageQuadrantDataSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            var schemaObj = MySchemas.VillageQuadrantDataSchema();

            return schemaMapper.MapToDto(schemaObj);
        }

        public static SchemaDto MultiFamilySolveDataSchema()
        {
            string item = "MultiFamilySolveDataSchema";
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SchemaProvider), item));
            // This is the last wrapper in the class, built with no element, like the methods just
            // above it.
            var schemaObj = MySchemas.MultiFamilySolveDataSchema();

            // When the mapper is SchemaMapper, a layout with three fields comes back with three
            // FieldDto entries in ListFields order. Each entry carries its container type as text,
            // such as Simple or Array, and its spec type id string.
            return schemaMapper.MapToDto(schemaObj);
        }
        #endregion
    }
}
