/*
 * Defines the Extensible Storage schemas the add-in reads and writes on Revit elements. Each is a
 * static method that returns the schema already registered under a fixed GUID or, when
 * Schema.Lookup finds none in the session, builds one with public read and write access, a schema
 * name and its fields, then registers it through Finish. Container schemas hold Entity arrays
 * whose sub-schema GUID must equal a record schema's GUID here, so record and container methods
 * come in matched pairs. Fourteen label-style schemas go through GetSchema and
 * GetListSchemaUpgrade instead: each has an old fieldless GUID and a new GUID with one bool Value.
 * Nearly all methods are marked Obsolete and name a SchemaProvider replacement; the class keeps no
 * state, so the session's schema registry is all that calls share.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;

namespace GarbeRen.Revit;

/// <summary>
/// Holds only constants and static methods. Callers share nothing through it except the schemas its
/// methods register in the Revit session. Within a session, any method returns the schema
/// registered first under its GUID on every later call.
/// </summary>
public static class MySchemas
{
    /// <summary>
    /// Old and new GUIDs for the same schema name are different Extensible Storage identities.
    /// Elements written under the old GUID keep their data only while the old GUID is still
    /// registered and checked. Changing any of these strings would orphan the entities already
    /// stored under it.
    /// </summary>
    private const string oldGuid_LotViewSheetSet = "{130A1AB9-DCE6-41AB-953D-D1EC553C5E6A}";
    /// <summary>
    /// Paired with the old LotViewSheetSet GUID in GetListSchemaUpgrade. LotViewSheetSetSchema
    /// passes it to GetSchema with true, so the schema under this GUID carries one bool Value
    /// field, unlike the fieldless old one above it.
    /// </summary>
    private const string newGuid_LotViewSheetSet = "{69076CCE-B02C-401B-9B4B-F292B3ED4572}";

    /// <summary>
    /// Used only by SolveViewSchema, which builds this schema fieldless and returns it just for an
    /// element that already carries an entity of it.
    /// </summary>
    private const string oldGuid_SolveView = "{6CB8573E-800F-4F02-9A6D-28728EF52290}";
    /// <summary>
    /// The SolveView schema that every element without an old-GUID entity gets, and the one
    /// returned when no element is passed; it is built with the bool Value field.
    /// </summary>
    private const string newGuid_SolveView = "{ED85C993-96AD-40A9-BEC4-A53EDD5AED2B}";

    private const string oldGuid_ExportView = "{5B3FD02B-09FE-46FF-8B1E-703CD3CC69D0}";
    /// <summary>
    /// ExportViewSchema returns this schema for a null element as well, because the check against
    /// the old GUID is skipped in that case.
    /// </summary>
    private const string newGuid_ExportView = "{D6781A0D-F0A2-4A56-9076-31A620E7F1EF}";

    /// <summary>
    /// These lowercase GUID strings must stay in this exact case, because GetSchema compares the
    /// argument against the list ordinally.
    /// </summary>
    private const string oldGuid_ExportFBXView = "{25fbf45e-ff1b-45b5-8fe4-0bdc1a2de646}";
    /// <summary>
    /// The new GUID of this pair is uppercase while its old partner is lowercase. GetSchema
    /// compares each spelling against its own tuple entry, so code must pass these constants
    /// themselves rather than retyped copies in another case.
    /// </summary>
    private const string newGuid_ExportFBXView = "{FB576E1D-6263-4D9A-BBEE-245F386968AE}";

    private const string oldGuid_ExportIFCView = "{4A553AEC-D9F2-4130-A2B8-547E9AD609DE}";
    /// <summary>
    /// Handed to GetSchema with true by ExportIFCViewSchema, which gives this GUID the bool Value
    /// layout.
    /// </summary>
    private const string newGuid_ExportIFCView = "{80BC6C5E-C588-4BFC-BA9E-91527542570C}";

    private const string oldGuid_ObjectOptionLabel = "{8D2259DA-1A5B-405A-B254-D0657B284BEE}";
    /// <summary>
    /// ObjectOptionLabelSchema passes this GUID to GetSchema with true. The ObjectOption schema
    /// further down has a GUID of its own and is not part of this pair.
    /// </summary>
    private const string newGuid_ObjectOptionLabel = "{E4E00C1E-6605-422B-9890-EF29DF40956E}";

    private const string oldGuid_PropertyOptionLabel = "{E894A214-B191-4A86-8B29-8841B6990D31}";
    /// <summary>
    /// The new PropertyOptionLabel GUID; PropertyOptionSchema and PropertyOptionConditionSchema use
    /// unrelated GUIDs and are built by their own methods, not by GetSchema.
    /// </summary>
    private const string newGuid_PropertyOptionLabel = "{D801EADC-C2F8-4771-90FC-2B7C1596A5E8}";

    private const string oldGuid_LinkedFileOptionLabel = "{236D3FFB-16D3-43E2-BECB-3CF1AF009DDD}";
    /// <summary>
    /// The new LinkedFileOptionLabel GUID, used only through LinkedFileOptionLabelSchema and the
    /// tuple list.
    /// </summary>
    private const string newGuid_LinkedFileOptionLabel = "{CD13B309-A31F-412A-BCE3-8D8D28442846}";

    private const string oldGuid_TextOptionLabel = "{53529873-E8A8-4BAC-8435-9F20C6C4E746}";
    /// <summary>
    /// The new TextOptionLabel GUID; it is separate from the TextOption container and its condition
    /// record.
    /// </summary>
    private const string newGuid_TextOptionLabel = "{27D0F3E2-9C50-4A7D-987A-F8CFE5687F56}";

    private const string oldGuid_TransformOptionLabel = "{96F4249C-0D82-4AC9-B36A-0C2A4D379491}";
    /// <summary>
    /// The new TransformOptionLabel GUID; the TransformOption schemas with Conditions entities sit
    /// under other GUIDs.
    /// </summary>
    private const string newGuid_TransformOptionLabel = "{8DF25213-F606-4387-A2BB-FAFBBBBDE1DE}";

    private const string oldGuid_ExtOpeningAutoDimLabel = "{94EB0793-060B-441C-8FA0-5E9D3933DA3B}";
    /// <summary>
    /// The new ExtOpeningAutoDimLabel GUID, with the bool Value layout once built through
    /// GetSchema.
    /// </summary>
    private const string newGuid_ExtOpeningAutoDimLabel = "{7D2188D2-6B9E-4D96-8F01-C7B2733358D3}";

    /// <summary>
    /// The old GUID of this pair is lowercase as well, so GetSchema accepts it only in that form.
    /// For the uppercase constants the reverse holds: a value round-tripped through
    /// Guid.ToString("B") comes out lowercase and would be rejected.
    /// </summary>
    private const string oldGuid_IntAutoDimLineLabels = "{ba8b303d-58e7-4a39-8b5c-117f3d7b2bab}";
    private const string newGuid_IntAutoDimLineLabels = "{0A224B2C-A48D-4CDE-BFF0-742B4CE29B5B}";

    /// <summary>
    /// Another lowercase old GUID; like the others it is matched character for character, braces
    /// included.
    /// </summary>
    private const string oldGuid_IntAutoDimWallOverrideLabel = "{8626f72a-ba1c-46b9-a012-0a1476a6ee6f}";
    private const string newGuid_IntAutoDimWallOverrideLabel = "{9C5DA193-C25D-4964-AA16-4C948851290D}";

    private const string oldGuid_ScopeBoxOptionLabel = "{EC60853C-7D67-4B0B-81DD-44CB8A24B487}";
    /// <summary>
    /// The last of the fourteen pairs; GetListSchemaUpgrade lists the same fourteen, one tuple per
    /// pair, and any pair missing there makes GetSchema throw for both of its GUIDs.
    /// </summary>
    private const string newGuid_ScopeBoxOptionLabel = "{FD1C7306-1383-420B-BBEC-9F9FF5FDC7D5}";

    /// <summary>
    /// These names become the schema names registered for both the old and the new GUID of each
    /// pair. They are public, so other code can rely on them. Changing one would register a
    /// different name under an existing GUID.
    /// </summary>
    public const string nameSchema_LotViewSheetSet = "LotViewSheetSet";
    /// <summary>
    /// Each name here is passed to GetSchema together with both GUIDs of its pair, so the old and
    /// the new schema share one name and differ only by GUID and fields.
    /// </summary>
    public const string nameSchema_SolveView = "SolveView";
    public const string nameSchema_ExportView = "ExportView";
    public const string nameSchema_ExportFBXView = "ExportFBXView";
    public const string nameSchema_ExportIFCView = "ExportIFCView";
    /// <summary>
    /// ObjectOptionLabel is a separate schema from ObjectOption: ObjectOptionSchema has its own
    /// GUID and a Rule field, while this name goes to the label pair built by GetSchema.
    /// </summary>
    public const string nameSchema_ObjectOptionLabel = "ObjectOptionLabel";
    public const string nameSchema_PropertyOptionLabel = "PropertyOptionLabel";
    public const string nameSchema_LinkedFileOptionLabel = "LinkedFileOptionLabel";
    public const string nameSchema_TextOptionLabel = "TextOptionLabel";
    public const string nameSchema_TransformOptionLabel = "TransformOptionLabel";
    /// <summary>
    /// ExtOpeningAutoDimLabel is separate from the ExtOpeningAutoDim schema below, which has its
    /// own GUID and a Conditions array of condition records.
    /// </summary>
    public const string nameSchema_ExtOpeningAutoDimLabel = "ExtOpeningAutoDimLabel";
    public const string nameSchema_IntAutoDimLineLabels = "IntAutoDimLineLabels";
    public const string nameSchema_IntAutoDimWallOverrideLabel = "IntAutoDimWallOverrideLabel";
    /// <summary>
    /// ScopeBoxOptionLabel is separate from ScopeBoxOption, which stores Conditions entities under
    /// a different GUID.
    /// </summary>
    public const string nameSchema_ScopeBoxOptionLabel = "ScopeBoxOptionLabel";

    /// <summary>
    /// Each tuple is (schema name, old GUID, new GUID). This list is the only source GetSchema uses
    /// to decide which GUIDs it will build. To add a new label-style schema, add its tuple here
    /// first, or GetSchema will throw for it.
    /// </summary>
    private static List<Tuple<string, string, string>> GetListSchemaUpgrade()
    {
        // The list is rebuilt on every call, so GetSchema allocates fourteen tuples each time it
        // runs.
        List<Tuple<string, string, string>> tupleData = new List<Tuple<string, string, string>>()
        {
            new Tuple<string, string, string>(nameSchema_LotViewSheetSet, oldGuid_LotViewSheetSet, newGuid_LotViewSheetSet),
            new Tuple<string, string, string>(nameSchema_SolveView, oldGuid_SolveView, newGuid_SolveView),
            new Tuple<string, string, string>(nameSchema_ExportView, oldGuid_ExportView, newGuid_ExportView),
            new Tuple<string, string, string>(nameSchema_ExportFBXView, oldGuid_ExportFBXView, newGuid_ExportFBXView),
            new Tuple<string, string, string>(nameSchema_ExportIFCView, oldGuid_ExportIFCView, newGuid_ExportIFCView),
            new Tuple<string, string, string>(nameSchema_ObjectOptionLabel, oldGuid_ObjectOptionLabel, newGuid_ObjectOptionLabel),
            new Tuple<string, string, string>(nameSchema_PropertyOptionLabel, oldGuid_PropertyOptionLabel, newGuid_PropertyOptionLabel),
            new Tuple<string, string, string>(nameSchema_LinkedFileOptionLabel, oldGuid_LinkedFileOptionLabel, newGuid_LinkedFileOptionLabel),
            new Tuple<string, string, string>(nameSchema_TextOptionLabel, oldGuid_TextOptionLabel, newGuid_TextOptionLabel),
            new Tuple<string, string, string>(nameSchema_TransformOptionLabel, oldGuid_TransformOptionLabel, newGuid_TransformOptionLabel),
            new Tuple<string, string, string>(nameSchema_ExtOpeningAutoDimLabel, oldGuid_ExtOpeningAutoDimLabel, newGuid_ExtOpeningAutoDimLabel),
            new Tuple<string, string, string>(nameSchema_IntAutoDimLineLabels, oldGuid_IntAutoDimLineLabels, newGuid_IntAutoDimLineLabels),
            new Tuple<string, string, string>(nameSchema_IntAutoDimWallOverrideLabel, oldGuid_IntAutoDimWallOverrideLabel,  newGuid_IntAutoDimWallOverrideLabel),
            new Tuple<string, string, string>(nameSchema_ScopeBoxOptionLabel, oldGuid_ScopeBoxOptionLabel, newGuid_ScopeBoxOptionLabel)
        };

        // GetSchema only tests whether a GUID appears as the second or third item of any tuple.
        // The order of the entries therefore carries no meaning, and the first item is never
        // compared with the name GetSchema is given.
        return tupleData;
    }

    /// <summary>
    /// Holds a single string field named JSON, so readers call Get&lt;string&gt;("JSON") and parse
    /// the text themselves. Extensible Storage finds fields by name, so the name here and in every
    /// reader must match exactly.
    /// </summary>
    [Obsolete("GarbeRenGlobalSchema is deprecated, please use SchemaProvider.GarbeRenGlobalSchema instead.")]
    public static Schema GarbeRenGlobalSchema()
    {
        // The same GUID literal appears three times in the method. All three must stay identical,
        // or the lookup and the builder would refer to different schemas.
        Guid v_guid = new Guid("{53C23AAF-2D1A-45AC-A940-28F49568A48D}");
        // The first lookup only tests whether the session already has a schema under this GUID;
        // the second call returns it. Either way the result is the schema already registered,
        // whatever layout it was registered with.
        if ((Schema.Lookup(v_guid) is Schema))
        {
            // The literal is parsed again rather than reusing v_guid. new Guid accepts braces and
            // either letter case, so this resolves the same schema as the test above.
            return Schema.Lookup(new Guid("{53C23AAF-2D1A-45AC-A940-28F49568A48D}"));
        }
        else
        {
            // Reached only when no schema under this GUID is registered yet in the session, so the
            // layout below applies just to that first registration.
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{53C23AAF-2D1A-45AC-A940-28F49568A48D}"));
            // Public read and write access lets any add-in read and change these entities, not
            // only this one.
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            // Nothing in this class looks a schema up by name; every lookup goes through the GUID.
            schemaBuilder.SetSchemaName("GarbeRenGlobal");
            // The whole payload is one string field, so its structure lives in the text and is not
            // checked by Extensible Storage.
            schemaBuilder.AddSimpleField("JSON", typeof(string));
            // Finish registers the schema in the session, so the next call takes the lookup branch
            // and never builds it a second time.
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// One string field named Value; readers fetch it with Get&lt;string&gt;("Value") after
    /// checking that the element's entity of this schema is valid.
    /// </summary>
    [Obsolete("GarbeRenProjectFolderSchema is deprecated, please use SchemaProvider.GarbeRenProjectFolderSchema instead.")]
    public static Schema GarbeRenProjectFolderSchema()
    {
        Guid v_guid = new Guid("{f4bf937a-a44f-4668-8d4d-12217a48cb4b}");
        // Same test-then-return pattern as GarbeRenGlobalSchema: a schema already registered under
        // this GUID wins over anything built below.
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{f4bf937a-a44f-4668-8d4d-12217a48cb4b}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{f4bf937a-a44f-4668-8d4d-12217a48cb4b}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("GarbeRenProjectFolder");
            // The only field; an entity of this schema stores exactly one string and nothing else.
            schemaBuilder.AddSimpleField("Value", typeof(string));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// Record schema for one group: GroupID, GroupName and IsOriginal.
    /// GarbeRenSolveInPlaceGroupsSchema_NewFromRevit2024 stores these records in its Groups array
    /// by naming this GUID as its sub-schema.
    /// </summary>
    [Obsolete("GarbeRenSolveInPlaceGroupSchema_NewFromRevit2024 is deprecated, please use SchemaProvider.GarbeRenSolveInPlaceGroupSchema instead.")]
    public static Schema GarbeRenSolveInPlaceGroupSchema_NewFromRevit2024()
    {
        Guid v_guid = new Guid("{851963E9-E73A-45E1-B5E8-1C2C5DD85F71}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{851963E9-E73A-45E1-B5E8-1C2C5DD85F71}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{851963E9-E73A-45E1-B5E8-1C2C5DD85F71}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            // GarbeRenSolveInPlaceGroupSchema registers the same name with the int layout, so the
            // name alone does not tell the two apart; only the GUID does.
            schemaBuilder.SetSchemaName("GarbeRenSolveInPlaceGroup");
            // The long type matters here. Entities written under this GUID must be read back with
            // long, not int.
            schemaBuilder.AddSimpleField("GroupID", typeof(long));
            schemaBuilder.AddSimpleField("GroupName", typeof(string));
            // IsOriginal is a plain bool, so every record carries it; an entity never set gives
            // the default value for the field.
            schemaBuilder.AddSimpleField("IsOriginal", typeof(bool));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// Container whose Groups field is a list of group records. Callers read it with
    /// Get&lt;IList&lt;Entity&gt;&gt;("Groups"), and each item must be an entity of the
    /// long-GroupID group schema.
    /// </summary>
    [Obsolete("GarbeRenSolveInPlaceGroupsSchema_NewFromRevit2024 is deprecated, please use SchemaProvider.GarbeRenSolveInPlaceGroupsSchema instead.")]
    public static Schema GarbeRenSolveInPlaceGroupsSchema_NewFromRevit2024()
    {
        Guid v_guid = new Guid("{B58BF7EA-2241-427B-A180-A487A97B242B}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{B58BF7EA-2241-427B-A180-A487A97B242B}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{B58BF7EA-2241-427B-A180-A487A97B242B}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            // This container shares its name with the int-layout container in
            // GarbeRenSolveInPlaceGroupsSchema; their sub-schema GUIDs differ, so records of one
            // cannot be placed in the other.
            schemaBuilder.SetSchemaName("GarbeRenSolveInPlaceGroups");
            var fieldBuilder = schemaBuilder.AddArrayField("Groups", typeof(Entity));
            // The GUID must match the long-GroupID group schema exactly. Pointing it at the int
            // layout would change what the array accepts.
            fieldBuilder.SetSubSchemaGUID(new Guid("{851963E9-E73A-45E1-B5E8-1C2C5DD85F71}"));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// Marked Obsolete with no message, unlike its neighbours. This is the int-GroupID group record
    /// that GarbeRenSolveInPlaceGroupsSchema names as its sub-schema.
    /// </summary>
    [Obsolete]
    public static Schema GarbeRenSolveInPlaceGroupSchema()
    {
        Guid v_guid = new Guid("{e8110349-96ec-4d57-8ca1-353878f43695}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{e8110349-96ec-4d57-8ca1-353878f43695}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{e8110349-96ec-4d57-8ca1-353878f43695}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            // Same name as the long-layout record; any code looking at both must tell them apart
            // by GUID.
            schemaBuilder.SetSchemaName("GarbeRenSolveInPlaceGroup");
            // GroupID is int in this layout and long in the newer one. Reads must use the type
            // that matches the schema the entity came from.
            schemaBuilder.AddSimpleField("GroupID", typeof(int));
            schemaBuilder.AddSimpleField("GroupName", typeof(string));
            schemaBuilder.AddSimpleField("IsOriginal", typeof(bool));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// Container for int-layout group records. Its Obsolete message names
    /// SchemaProvider.GarbeRenSolveInPlaceGroupsSchema_Old, not the unsuffixed provider member.
    /// </summary>
    [Obsolete("GarbeRenSolveInPlaceGroupsSchema is deprecated, please use SchemaProvider.GarbeRenSolveInPlaceGroupsSchema_Old instead.")]
    public static Schema GarbeRenSolveInPlaceGroupsSchema()
    {
        Guid v_guid = new Guid("{c4e1a8de-76ac-46a2-a7b0-35deb399a135}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{c4e1a8de-76ac-46a2-a7b0-35deb399a135}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{c4e1a8de-76ac-46a2-a7b0-35deb399a135}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("GarbeRenSolveInPlaceGroups");
            // Like its newer counterpart, Groups is an array of Entity values read with
            // Get<IList<Entity>>, so an entity holds any number of group records, none included.
            var fieldBuilder = schemaBuilder.AddArrayField("Groups", typeof(Entity));
            // The GUID must equal the int-layout group schema's GUID.
            fieldBuilder.SetSubSchemaGUID(new Guid("{e8110349-96ec-4d57-8ca1-353878f43695}"));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// Registered under the name OptionsBarSolveInPlace3d. Lookups here go only by GUID, so the
    /// name's difference from the method name has no effect on them.
    /// </summary>
    [Obsolete("OptionsBarSolveInPlaceSchema is deprecated, please use SchemaProvider.OptionsBarSolveInPlaceSchema instead.")]
    public static Schema OptionsBarSolveInPlaceSchema()
    {
        Guid v_guid = new Guid("{00bdba6f-5277-4dbd-adf1-10a1ce369cbb}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{00bdba6f-5277-4dbd-adf1-10a1ce369cbb}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{00bdba6f-5277-4dbd-adf1-10a1ce369cbb}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("OptionsBarSolveInPlace3d");
            // One bool named ThreeD; an element with no entity of this schema returns an invalid
            // entity from GetEntity, so IsValid has to be checked before the flag is read.
            schemaBuilder.AddSimpleField("ThreeD", typeof(bool));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// One bool named Value. The registered name keeps the Schema suffix, so it equals the method
    /// name, unlike most schemas in this class.
    /// </summary>
    [Obsolete("PurgeAfterSolveSchema is deprecated, please use SchemaProvider.PurgeAfterSolveSchema instead.")]
    public static Schema PurgeAfterSolveSchema()
    {
        Guid v_guid = new Guid("{648c99d1-7d0c-46ff-b75c-bb830c3e2453}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{648c99d1-7d0c-46ff-b75c-bb830c3e2453}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{648c99d1-7d0c-46ff-b75c-bb830c3e2453}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("PurgeAfterSolveSchema");
            schemaBuilder.AddSimpleField("Value", typeof(bool));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// Chooses the schema a caller should use on element: the old fieldless one when element
    /// already carries an entity of it, otherwise the new one with a bool Value. A null element
    /// always gets the new schema.
    /// </summary>
    [Obsolete("LotViewSheetSetSchema is deprecated, please use SchemaProvider.LotViewSheetSetSchema instead.")]
    public static Schema LotViewSheetSetSchema(Element element = null)
    {
        // The old schema is resolved before the element check, because GetEntity needs a Schema
        // object. Passing false keeps it fieldless, matching the layout stored under that GUID.
        Schema schemaOld_LotViewSheetSet = GetSchema(oldGuid_LotViewSheetSet, nameSchema_LotViewSheetSet, false);

        // Short-circuiting on null keeps GetEntity from being called when no element is given.
        // IsValid is false when the element has no entity of this schema.
        if (element != null && element.GetEntity(schemaOld_LotViewSheetSet).IsValid())
            return schemaOld_LotViewSheetSet;

        // Passing true gives the new layout, with one bool "Value" field.
        return GetSchema(newGuid_LotViewSheetSet, nameSchema_LotViewSheetSet, true);
    }

    /// <summary>
    /// Two fields: ExportPDFSettings holds an ElementId and Rule a string. The stored id is only a
    /// value; this schema does not check it against the document's elements.
    /// </summary>
    [Obsolete("LotJobSheetSetSchema is deprecated, please use SchemaProvider.LotJobSheetSetSchema instead.")]
    public static Schema LotJobSheetSetSchema()
    {
        Guid v_guid = new Guid("{70E66B6C-05D9-4580-B755-D44ED1B32A9E}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{70E66B6C-05D9-4580-B755-D44ED1B32A9E}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{70E66B6C-05D9-4580-B755-D44ED1B32A9E}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("LotJobSheetSet");
            // The ElementId and the Rule string live on one entity, so one element stores both or
            // neither.
            schemaBuilder.AddSimpleField("ExportPDFSettings", typeof(ElementId));
            schemaBuilder.AddSimpleField("Rule", typeof(string));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// A single ElementId named Value. It matches the ExportPDFSettings field of LotJobSheetSet in
    /// type but sits under its own GUID, so an entity of one cannot be read through the other.
    /// </summary>
    [Obsolete("LotJobExportPDFSettingSchema is deprecated, please use SchemaProvider.LotJobExportPDFSettingSchema instead.")]
    public static Schema LotJobExportPDFSettingSchema()
    {
        Guid v_guid = new Guid("{CA62C8AE-0E7B-47D7-9C29-8959891A3EBF}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{CA62C8AE-0E7B-47D7-9C29-8959891A3EBF}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{CA62C8AE-0E7B-47D7-9C29-8959891A3EBF}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("LotJobExportPDFSettings");
            schemaBuilder.AddSimpleField("Value", typeof(ElementId));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// Two ElementId fields, ViewSheetSet and ExportPDFSettings, stored together on one entity.
    /// </summary>
    [Obsolete("QcPdfExportSettingSchema is deprecated, please use SchemaProvider.QcPdfExportSettingSchema instead.")]
    public static Schema QcPdfExportSettingSchema()
    {
        Guid v_guid = new Guid("{F8A3E2D1-7B4C-4E9F-A6D2-1C3B5E8F9A0D}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{F8A3E2D1-7B4C-4E9F-A6D2-1C3B5E8F9A0D}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{F8A3E2D1-7B4C-4E9F-A6D2-1C3B5E8F9A0D}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("QcPdfExportSetting");
            schemaBuilder.AddSimpleField("ViewSheetSet", typeof(ElementId));
            schemaBuilder.AddSimpleField("ExportPDFSettings", typeof(ElementId));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// One ElementId named Value; callers write it with Set&lt;ElementId&gt; and read it back with
    /// Get&lt;ElementId&gt;.
    /// </summary>
    [Obsolete("PrimarySolveViewSchema is deprecated, please use SchemaProvider.PrimarySolveViewSchema instead.")]
    public static Schema PrimarySolveViewSchema()
    {
        Guid v_guid = new Guid("{442F30AA-A523-4914-8764-1BD442852C3A}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{442F30AA-A523-4914-8764-1BD442852C3A}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{442F30AA-A523-4914-8764-1BD442852C3A}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("PrimarySolveView");
            schemaBuilder.AddSimpleField("Value", typeof(ElementId));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// The same selection as LotViewSheetSetSchema: the old SolveView schema is returned only for
    /// an element that already carries an entity of it.
    /// </summary>
    [Obsolete("SolveViewSchema is deprecated, please use SchemaProvider.SolveViewSchema instead.")]
    public static Schema SolveViewSchema(Element element = null)
    {
        // This call runs on every invocation, including those with element null, so the fieldless
        // old schema is registered in the session either way.
        Schema schemaOld_SolveView = GetSchema(oldGuid_SolveView, nameSchema_SolveView, false);

        if (element != null && element.GetEntity(schemaOld_SolveView).IsValid())
            return schemaOld_SolveView;

        // Returned both for a null element and for an element without an old-GUID entity; an
        // element with no entity at all therefore gets the new layout.
        return GetSchema(newGuid_SolveView, nameSchema_SolveView, true);
    }

    /// <summary>
    /// Same old-or-new choice for ExportView; the old and new schemas share the name ExportView and
    /// differ by GUID and fields.
    /// </summary>
    [Obsolete("ExportViewSchema is deprecated, please use SchemaProvider.ExportViewSchema instead.")]
    public static Schema ExportViewSchema(Element element = null)
    {
        // GetSchema accepts this constant because it appears unchanged in the ExportView tuple.
        Schema schemaOld_ExportView = GetSchema(oldGuid_ExportView, nameSchema_ExportView, false);

        if (element != null && element.GetEntity(schemaOld_ExportView).IsValid())
            return schemaOld_ExportView;

        return GetSchema(newGuid_ExportView, nameSchema_ExportView, true);
    }

    /// <summary>
    /// oldGuid_ExportFBXView is the lowercase constant, which matches its tuple exactly; a retyped
    /// uppercase copy of it would make GetSchema throw here.
    /// </summary>
    [Obsolete("ExportFBXViewSchema is deprecated, please use SchemaProvider.ExportFBXViewSchema instead.")]
    public static Schema ExportFBXViewSchema(Element element = null)
    {
        Schema schemaOld_ExportFBXView = GetSchema(oldGuid_ExportFBXView, nameSchema_ExportFBXView, false);

        if (element != null && element.GetEntity(schemaOld_ExportFBXView).IsValid())
            return schemaOld_ExportFBXView;

        return GetSchema(newGuid_ExportFBXView, nameSchema_ExportFBXView, true);
    }

    /// <summary>
    /// Same old-or-new choice for ExportIFCView.
    /// </summary>
    [Obsolete("ExportIFCViewSchema is deprecated, please use SchemaProvider.ExportIFCViewSchema instead.")]
    public static Schema ExportIFCViewSchema(Element element = null)
    {
        Schema schemaOld_ExportIFCView = GetSchema(oldGuid_ExportIFCView, nameSchema_ExportIFCView, false);

        if (element != null && element.GetEntity(schemaOld_ExportIFCView).IsValid())
            return schemaOld_ExportIFCView;

        // For a null element this is the only schema resolved after the old one, so callers that
        // create entities on new elements write them under this GUID.
        return GetSchema(newGuid_ExportIFCView, nameSchema_ExportIFCView, true);
    }

    /// <summary>
    /// The long-layout MasterSetView. MasterSetViewSchema registers the same name with an int
    /// SourceViewId under another GUID, so both schemas can exist in one session.
    /// </summary>
    [Obsolete("MasterSetViewSchema_NewFromRevit2024 is deprecated, please use SchemaProvider.MasterSetViewSchema instead.")]
    public static Schema MasterSetViewSchema_NewFromRevit2024()
    {
        Guid v_guid = new Guid("{F6300B3D-A88A-46B4-8F7D-C6C903CF118E}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{F6300B3D-A88A-46B4-8F7D-C6C903CF118E}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{F6300B3D-A88A-46B4-8F7D-C6C903CF118E}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("MasterSetView");
            // Keep this field long. Entities under this GUID were written with that type.
            schemaBuilder.AddSimpleField("SourceViewId", typeof(long));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// Its Obsolete message points to SchemaProvider.MasterSetViewSchema_Old. SourceViewId is int
    /// here, so it is read with Get&lt;int&gt;, and a value above int.MaxValue, 2,147,483,647,
    /// cannot be stored in this layout.
    /// </summary>
    [Obsolete("MasterSetViewSchema is deprecated, please use SchemaProvider.MasterSetViewSchema_Old instead.")]
    public static Schema MasterSetViewSchema()
    {
        Guid v_guid = new Guid("{01A6282A-C29F-4F52-930C-3DF2A7909BFA}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{01A6282A-C29F-4F52-930C-3DF2A7909BFA}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{01A6282A-C29F-4F52-930C-3DF2A7909BFA}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("MasterSetView");
            schemaBuilder.AddSimpleField("SourceViewId", typeof(int));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// Two string fields, OptionSetCode and SourceViewName; no id is stored, so the source view is
    /// identified by its name text.
    /// </summary>
    [Obsolete("MasterSetDataSchema is deprecated, please use SchemaProvider.MasterSetDataSchema instead.")]
    public static Schema MasterSetDataSchema()
    {
        Guid v_guid = new Guid("{DC30A706-3674-47BF-9CAB-FF02FD6B7B01}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{DC30A706-3674-47BF-9CAB-FF02FD6B7B01}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{DC30A706-3674-47BF-9CAB-FF02FD6B7B01}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("MasterSetData");
            schemaBuilder.AddSimpleField("OptionSetCode", typeof(string));
            schemaBuilder.AddSimpleField("SourceViewName", typeof(string));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// Container whose ViewMaps array holds the long-TargetParameterId map records.
    /// </summary>
    [Obsolete("MasterSetViewMappingSchema_NewFromRevit2024 is deprecated, please use SchemaProvider.MasterSetViewMappingSchema instead.")]
    public static Schema MasterSetViewMappingSchema_NewFromRevit2024()
    {
        Guid v_guid = new Guid("{9A2CE38E-3F6A-4081-ADF7-53E782D3E2C9}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{9A2CE38E-3F6A-4081-ADF7-53E782D3E2C9}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{9A2CE38E-3F6A-4081-ADF7-53E782D3E2C9}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("MasterSetViewMapping");
            var fieldBuilder = schemaBuilder.AddArrayField("ViewMaps", typeof(Entity));
            // This GUID must equal MasterSetViewMapSchema_NewFromRevit2024's GUID.
            fieldBuilder.SetSubSchemaGUID(new Guid("{60854FD4-A09B-4B5F-8F31-D7F362E3FEC4}"));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// Map record with four fields. Its GUID is the sub-schema of
    /// MasterSetViewMappingSchema_NewFromRevit2024, so only entities of this schema fit in that
    /// container's ViewMaps array.
    /// </summary>
    [Obsolete("MasterSetViewMapSchema_NewFromRevit2024 is deprecated, please use SchemaProvider.MasterSetViewMapSchema instead.")]
    public static Schema MasterSetViewMapSchema_NewFromRevit2024()
    {
        Guid v_guid = new Guid("{60854FD4-A09B-4B5F-8F31-D7F362E3FEC4}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{60854FD4-A09B-4B5F-8F31-D7F362E3FEC4}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{60854FD4-A09B-4B5F-8F31-D7F362E3FEC4}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("MasterSetViewMap");
            // SourceValueType and SourceViewType are stored as int. The meaning of each value is
            // defined by the code that writes them.
            schemaBuilder.AddSimpleField("SourceValueType", typeof(int));
            schemaBuilder.AddSimpleField("SourceViewType", typeof(int));
            schemaBuilder.AddSimpleField("SourceValue", typeof(string));
            // TargetParameterId is long here and int in MasterSetViewMapSchema, so a reader must
            // know which GUID an entity came from before choosing Get<long> or Get<int>.
            schemaBuilder.AddSimpleField("TargetParameterId", typeof(long));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// Container for the int-layout map records. It shares the name MasterSetViewMapping with the
    /// newer container; the GUID and the sub-schema differ.
    /// </summary>
    [Obsolete("MasterSetViewMappingSchema is deprecated, please use SchemaProvider.MasterSetViewMappingSchema_Old instead.")]
    public static Schema MasterSetViewMappingSchema()
    {
        Guid v_guid = new Guid("{7F1B82CF-016A-4DF0-A5DF-D3F1FC23E6C9}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{7F1B82CF-016A-4DF0-A5DF-D3F1FC23E6C9}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{7F1B82CF-016A-4DF0-A5DF-D3F1FC23E6C9}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("MasterSetViewMapping");
            var fieldBuilder = schemaBuilder.AddArrayField("ViewMaps", typeof(Entity));
            // This GUID must equal MasterSetViewMapSchema's GUID.
            fieldBuilder.SetSubSchemaGUID(new Guid("{724DCC5F-1832-4C76-A6C5-3EA0D83D5C23}"));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// The int-layout map record, with the same four field names as the newer one but
    /// TargetParameterId as int.
    /// </summary>
    [Obsolete("MasterSetViewMapSchema is deprecated, please use SchemaProvider.MasterSetViewMapSchema_Old instead.")]
    public static Schema MasterSetViewMapSchema()
    {
        Guid v_guid = new Guid("{724DCC5F-1832-4C76-A6C5-3EA0D83D5C23}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{724DCC5F-1832-4C76-A6C5-3EA0D83D5C23}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{724DCC5F-1832-4C76-A6C5-3EA0D83D5C23}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("MasterSetViewMap");
            schemaBuilder.AddSimpleField("SourceValueType", typeof(int));
            schemaBuilder.AddSimpleField("SourceViewType", typeof(int));
            schemaBuilder.AddSimpleField("SourceValue", typeof(string));
            // The only field whose type differs between the two map layouts; the other three are
            // the same in both.
            schemaBuilder.AddSimpleField("TargetParameterId", typeof(int));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// One array of strings named OptionSets, read with
    /// Get&lt;IList&lt;string&gt;&gt;("OptionSets").
    /// </summary>
    [Obsolete("ExportViewOptionSetsSchema is deprecated, please use SchemaProvider.ExportViewOptionSetsSchema instead.")]
    public static Schema ExportViewOptionSetsSchema()
    {
        Guid v_guid = new Guid("{F70D271B-813C-4F4F-B5EC-E2F5C1F70081}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{F70D271B-813C-4F4F-B5EC-E2F5C1F70081}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{F70D271B-813C-4F4F-B5EC-E2F5C1F70081}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("ExportViewOptionSets");
            // A string array field needs no sub-schema; only Entity fields do.
            schemaBuilder.AddArrayField("OptionSets", typeof(string));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// One string array named Options, the same shape as ExportViewOptionSets but under its own
    /// GUID and name.
    /// </summary>
    [Obsolete("SolvedProjectOptionsSchema is deprecated, please use SchemaProvider.SolvedProjectOptionsSchema instead.")]
    public static Schema SolvedProjectOptionsSchema()
    {
        Guid v_guid = new Guid("{2E5BF473-6DCD-4C70-8E32-FD76C6BA36A2}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{2E5BF473-6DCD-4C70-8E32-FD76C6BA36A2}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{2E5BF473-6DCD-4C70-8E32-FD76C6BA36A2}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("SolvedProjectOptions");
            schemaBuilder.AddArrayField("Options", typeof(string));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// One ElementId named Value; the schema stores a single id per element.
    /// </summary>
    [Obsolete("ExportDWGSettingsSchema is deprecated, please use SchemaProvider.ExportDWGSettingsSchema instead.")]
    public static Schema ExportDWGSettingsSchema()
    {
        Guid v_guid = new Guid("{C1E96F47-02A9-41D2-A781-5C39442B6883}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{C1E96F47-02A9-41D2-A781-5C39442B6883}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{C1E96F47-02A9-41D2-A781-5C39442B6883}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("ExportDWGSettings");
            schemaBuilder.AddSimpleField("Value", typeof(ElementId));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// Same one-ElementId layout as ExportDWGSettings, under its own GUID and name.
    /// </summary>
    [Obsolete("OptionSetViewTemplateSchema is deprecated, please use SchemaProvider.OptionSetViewTemplateSchema instead.")]
    public static Schema OptionSetViewTemplateSchema()
    {
        Guid v_guid = new Guid("{C3803BA2-6BFA-46BE-847B-834295A5D79A}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{C3803BA2-6BFA-46BE-847B-834295A5D79A}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{C3803BA2-6BFA-46BE-847B-834295A5D79A}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("OptionSetViewTemplate");
            schemaBuilder.AddSimpleField("Value", typeof(ElementId));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// One ElementId named Value; nothing here ties the id to scope boxes beyond the name.
    /// </summary>
    [Obsolete("OptionSetScopeBoxSchema is deprecated, please use SchemaProvider.OptionSetScopeBoxSchema instead.")]
    public static Schema OptionSetScopeBoxSchema()
    {
        Guid v_guid = new Guid("{8FB49268-E12C-4C85-AC7E-892E6D85D6DA}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{8FB49268-E12C-4C85-AC7E-892E6D85D6DA}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{8FB49268-E12C-4C85-AC7E-892E6D85D6DA}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("OptionSetScopeBox");
            schemaBuilder.AddSimpleField("Value", typeof(ElementId));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// One ElementId named Value, registered as OptionLabelTextType.
    /// </summary>
    [Obsolete("OptionLabelTextTypeSchema is deprecated, please use SchemaProvider.OptionLabelTextTypeSchema instead.")]
    public static Schema OptionLabelTextTypeSchema()
    {
        Guid v_guid = new Guid("{30BBDD3D-CA9C-45DA-B382-491F187EC3BF}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{30BBDD3D-CA9C-45DA-B382-491F187EC3BF}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{30BBDD3D-CA9C-45DA-B382-491F187EC3BF}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("OptionLabelTextType");
            schemaBuilder.AddSimpleField("Value", typeof(ElementId));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// One ElementId named Value. The registered name is the literal below, not the method name;
    /// changing it would register a different name for this GUID in new sessions.
    /// </summary>
    [Obsolete("OptionLabelLineStyleSchema is deprecated, please use SchemaProvider.OptionLabelLineStyleSchema instead.")]
    public static Schema OptionLabelLineStyleSchema()
    {
        Guid v_guid = new Guid("{2D4A784F-4FA4-40A6-88BE-B6C3E97760B5}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{2D4A784F-4FA4-40A6-88BE-B6C3E97760B5}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{2D4A784F-4FA4-40A6-88BE-B6C3E97760B5}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("OptionLabelLineStlye");
            schemaBuilder.AddSimpleField("Value", typeof(ElementId));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// One ElementId named Value. As with OptionLabelLineStyleSchema, the registered name is the
    /// literal passed to SetSchemaName below.
    /// </summary>
    [Obsolete("IntAutoDimReferenceLineStyleSchema is deprecated, please use SchemaProvider.IntAutoDimReferenceLineStyleSchema instead.")]
    public static Schema IntAutoDimReferenceLineStyleSchema()
    {
        Guid v_guid = new Guid("{72C548DF-2DDD-4E59-9235-AB056CCE4EF4}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{72C548DF-2DDD-4E59-9235-AB056CCE4EF4}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{72C548DF-2DDD-4E59-9235-AB056CCE4EF4}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("IntAutoDimReferenceLineStlye");
            schemaBuilder.AddSimpleField("Value", typeof(ElementId));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// One ElementId named Value; a separate GUID from the reference-line schema above, so an
    /// element can carry both.
    /// </summary>
    [Obsolete("IntAutoDimOffsetLineStyleSchema is deprecated, please use SchemaProvider.IntAutoDimOffsetLineStyleSchema instead.")]
    public static Schema IntAutoDimOffsetLineStyleSchema()
    {
        Guid v_guid = new Guid("{3bcdaaee-24f5-4e20-a04d-aaaeb4612ba8}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{3bcdaaee-24f5-4e20-a04d-aaaeb4612ba8}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{3bcdaaee-24f5-4e20-a04d-aaaeb4612ba8}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("IntAutoDimOffsetLineStlye");
            schemaBuilder.AddSimpleField("Value", typeof(ElementId));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// One int named Value. The meaning of each stored number is set by the code that writes it.
    /// </summary>
    [Obsolete("IntAutoDimWallModeSchema is deprecated, please use SchemaProvider.IntAutoDimWallModeSchema instead.")]
    public static Schema IntAutoDimWallModeSchema()
    {
        Guid v_guid = new Guid("{a6037b17-fdb9-48ee-87a0-29f7cda55749}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{a6037b17-fdb9-48ee-87a0-29f7cda55749}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{a6037b17-fdb9-48ee-87a0-29f7cda55749}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("IntAutoDimWallMode");
            schemaBuilder.AddSimpleField("Value", typeof(int));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// One string named Value; its format is whatever the writing code puts into it.
    /// </summary>
    [Obsolete("IntAutoDimHideDimensionsSchema is deprecated, please use SchemaProvider.IntAutoDimHideDimensionsSchema instead.")]
    public static Schema IntAutoDimHideDimensionsSchema()
    {
        Guid v_guid = new Guid("{c8ea65f5-2b1d-4c6b-8fe0-df747abe8f41}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{c8ea65f5-2b1d-4c6b-8fe0-df747abe8f41}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{c8ea65f5-2b1d-4c6b-8fe0-df747abe8f41}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("IntAutoDimHideDimensions");
            schemaBuilder.AddSimpleField("Value", typeof(string));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// Same single-string layout as IntAutoDimHideDimensions, under its own GUID.
    /// </summary>
    [Obsolete("ExtOpgAutoDimHideDimensionsSchema is deprecated, please use SchemaProvider.ExtOpgAutoDimHideDimensionsSchema instead.")]
    public static Schema ExtOpgAutoDimHideDimensionsSchema()
    {
        Guid v_guid = new Guid("{71839b0d-6c72-4283-b220-f3eb28c238f5}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{71839b0d-6c72-4283-b220-f3eb28c238f5}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{71839b0d-6c72-4283-b220-f3eb28c238f5}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("ExtOpgAutoDimHideDimensions");
            schemaBuilder.AddSimpleField("Value", typeof(string));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// Same single-string layout again; the three hide-dimension schemas differ only by GUID and
    /// name.
    /// </summary>
    [Obsolete("ExtWallAutoDimHideDimensionsSchema is deprecated, please use SchemaProvider.ExtWallAutoDimHideDimensionsSchema instead.")]
    public static Schema ExtWallAutoDimHideDimensionsSchema()
    {
        Guid v_guid = new Guid("{e1dd215a-3cf5-4a80-97de-dbdaf7330156}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{e1dd215a-3cf5-4a80-97de-dbdaf7330156}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{e1dd215a-3cf5-4a80-97de-dbdaf7330156}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("ExtWallAutoDimHideDimensions");
            schemaBuilder.AddSimpleField("Value", typeof(string));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// One string named Value, the first of three relocate-dimension schemas with this layout.
    /// </summary>
    [Obsolete("IntAutoDimRelocateDimensionsSchema is deprecated, please use SchemaProvider.IntAutoDimRelocateDimensionsSchema instead.")]
    public static Schema IntAutoDimRelocateDimensionsSchema()
    {
        Guid v_guid = new Guid("{17d3ab2a-60b1-460e-8091-47b60d49691c}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{17d3ab2a-60b1-460e-8091-47b60d49691c}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{17d3ab2a-60b1-460e-8091-47b60d49691c}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("IntAutoDimRelocateDimensions");
            schemaBuilder.AddSimpleField("Value", typeof(string));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// Same single-string layout as IntAutoDimRelocateDimensions, under its own GUID.
    /// </summary>
    [Obsolete("ExtOpgAutoDimRelocateDimensionsSchema is deprecated, please use SchemaProvider.ExtOpgAutoDimRelocateDimensionsSchema instead.")]
    public static Schema ExtOpgAutoDimRelocateDimensionsSchema()
    {
        Guid v_guid = new Guid("{e76c641b-3653-467c-96c7-dfddd1121494}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{e76c641b-3653-467c-96c7-dfddd1121494}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{e76c641b-3653-467c-96c7-dfddd1121494}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("ExtOpgAutoDimRelocateDimensions");
            schemaBuilder.AddSimpleField("Value", typeof(string));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// The third relocate-dimension schema; one string named Value.
    /// </summary>
    [Obsolete("ExtWallAutoDimRelocateDimensionsSchema is deprecated, please use SchemaProvider.ExtWallAutoDimRelocateDimensionsSchema instead.")]
    public static Schema ExtWallAutoDimRelocateDimensionsSchema()
    {
        Guid v_guid = new Guid("{4e07a141-47a0-4c49-958b-0c1bcf0d0f7a}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{4e07a141-47a0-4c49-958b-0c1bcf0d0f7a}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{4e07a141-47a0-4c49-958b-0c1bcf0d0f7a}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("ExtWallAutoDimRelocateDimensions");
            schemaBuilder.AddSimpleField("Value", typeof(string));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// A bool IgnoreProjectWallTypeOverrides plus a WallTypeOverrides array of records built by
    /// IntAutoDimWallTypeOverrideSchema.
    /// </summary>
    [Obsolete("IntAutoDimWallTypeOverridesSchema is deprecated, please use SchemaProvider.IntAutoDimWallTypeOverridesSchema instead.")]
    public static Schema IntAutoDimWallTypeOverridesSchema()
    {
        Guid v_guid = new Guid("{c2271e4c-3aea-4a94-9988-853dda50723b}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{c2271e4c-3aea-4a94-9988-853dda50723b}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{c2271e4c-3aea-4a94-9988-853dda50723b}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("IntAutoDimWallTypeOverrides");
            // IgnoreProjectWallTypeOverrides sits beside the array, so one entity carries both the
            // switch and the list.
            schemaBuilder.AddSimpleField("IgnoreProjectWallTypeOverrides", typeof(bool));
            var fieldBuilder = schemaBuilder.AddArrayField("WallTypeOverrides", typeof(Entity));
            // This GUID must equal IntAutoDimWallTypeOverrideSchema's GUID.
            fieldBuilder.SetSubSchemaGUID(new Guid("{2f86826d-d3d1-4bdf-b138-7f402918bcce}"));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// Record for one wall type: WallTypeId and an int Value. Only entities of this schema fit in
    /// the WallTypeOverrides array.
    /// </summary>
    [Obsolete("IntAutoDimWallTypeOverrideSchema is deprecated, please use SchemaProvider.IntAutoDimWallTypeOverrideSchema instead.")]
    public static Schema IntAutoDimWallTypeOverrideSchema()
    {
        Guid v_guid = new Guid("{2f86826d-d3d1-4bdf-b138-7f402918bcce}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{2f86826d-d3d1-4bdf-b138-7f402918bcce}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{2f86826d-d3d1-4bdf-b138-7f402918bcce}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("IntAutoDimWallTypeOverride");
            schemaBuilder.AddSimpleField("WallTypeId", typeof(ElementId));
            // Value is a plain int; its meaning comes from the code that writes it.
            schemaBuilder.AddSimpleField("Value", typeof(int));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// Container whose WallInstanceOverrides array holds records built by
    /// IntAutoDimWallInstanceOverrideSchema.
    /// </summary>
    [Obsolete("IntAutoDimWallInstanceOverridesSchema is deprecated, please use SchemaProvider.IntAutoDimWallInstanceOverridesSchema instead.")]
    public static Schema IntAutoDimWallInstanceOverridesSchema()
    {
        Guid v_guid = new Guid("{65584f2c-c57c-4e43-89ac-baa18f981baf}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{65584f2c-c57c-4e43-89ac-baa18f981baf}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{65584f2c-c57c-4e43-89ac-baa18f981baf}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("IntAutoDimWallInstanceOverrides");
            var fieldBuilder = schemaBuilder.AddArrayField("WallInstanceOverrides", typeof(Entity));
            // This GUID must equal IntAutoDimWallInstanceOverrideSchema's GUID.
            fieldBuilder.SetSubSchemaGUID(new Guid("{5a76dd5e-9668-4388-b742-5ae18e9dd5e0}"));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// Record with ViewId and an int Value; ViewId here takes the place of WallTypeId in the type
    /// record, so both record schemas pair an id with an int.
    /// </summary>
    [Obsolete("IntAutoDimWallInstanceOverrideSchema is deprecated, please use SchemaProvider.IntAutoDimWallInstanceOverrideSchema instead.")]
    public static Schema IntAutoDimWallInstanceOverrideSchema()
    {
        Guid v_guid = new Guid("{5a76dd5e-9668-4388-b742-5ae18e9dd5e0}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{5a76dd5e-9668-4388-b742-5ae18e9dd5e0}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{5a76dd5e-9668-4388-b742-5ae18e9dd5e0}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("IntAutoDimWallInstanceOverride");
            schemaBuilder.AddSimpleField("ViewId", typeof(ElementId));
            schemaBuilder.AddSimpleField("Value", typeof(int));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// One ElementId named Value, registered as AutoDimWallType.
    /// </summary>
    [Obsolete("AutoDimWallTypeSchema is deprecated, please use SchemaProvider.AutoDimWallTypeSchema instead.")]
    public static Schema AutoDimWallTypeSchema()
    {
        Guid v_guid = new Guid("{F6BB0693-228B-4144-9DCA-F1A0E4663BA7}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{F6BB0693-228B-4144-9DCA-F1A0E4663BA7}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{F6BB0693-228B-4144-9DCA-F1A0E4663BA7}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("AutoDimWallType");
            schemaBuilder.AddSimpleField("Value", typeof(ElementId));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// One ElementId named Value, registered as AutoDimOpeningType.
    /// </summary>
    [Obsolete("AutoDimWallInstanceSchema is deprecated, please use SchemaProvider.AutoDimWallInstanceSchema instead.")]
    public static Schema AutoDimOpeningTypeSchema()
    {
        Guid v_guid = new Guid("{A5B6BF81-2F74-4633-9CBA-FCCB4817CE4B}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{A5B6BF81-2F74-4633-9CBA-FCCB4817CE4B}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{A5B6BF81-2F74-4633-9CBA-FCCB4817CE4B}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("AutoDimOpeningType");
            schemaBuilder.AddSimpleField("Value", typeof(ElementId));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// One ElementId named Value, registered as AutoDimIntType.
    /// </summary>
    [Obsolete("AutoDimIntTypeSchema is deprecated, please use SchemaProvider.AutoDimIntTypeSchema instead.")]
    public static Schema AutoDimIntTypeSchema()
    {
        Guid v_guid = new Guid("{69cc6417-baf6-4687-a4e2-bb5786322887}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{69cc6417-baf6-4687-a4e2-bb5786322887}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{69cc6417-baf6-4687-a4e2-bb5786322887}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("AutoDimIntType");
            schemaBuilder.AddSimpleField("Value", typeof(ElementId));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// Eight double fields: an offset and a spacing for each of front, back, left and right, all
    /// with the Length spec.
    /// </summary>
    [Obsolete("AutoDimSpacingSchema is deprecated, please use SchemaProvider.AutoDimSpacingSchema instead.")]
    public static Schema AutoDimSpacingSchema()
    {
        Guid v_guid = new Guid("{CC4E23D5-AF00-4B1C-9B83-EC827C0FEE5B}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{CC4E23D5-AF00-4B1C-9B83-EC827C0FEE5B}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{CC4E23D5-AF00-4B1C-9B83-EC827C0FEE5B}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("AutoDimSpacing");

            // Get and Set on these fields take a unit. Read with UnitTypeId.Feet, a value comes
            // back in Revit's internal length unit, so a front offset of 6 inches reads as 0.5.
            var fieldBuilder = schemaBuilder.AddSimpleField("FrontOffset", typeof(double));
            // A double field needs a spec. Without SetSpec, Finish rejects the schema.
            fieldBuilder.SetSpec(SpecTypeId.Length);

            fieldBuilder = schemaBuilder.AddSimpleField("BackOffset", typeof(double));
            fieldBuilder.SetSpec(SpecTypeId.Length);

            fieldBuilder = schemaBuilder.AddSimpleField("LeftOffset", typeof(double));
            fieldBuilder.SetSpec(SpecTypeId.Length);

            fieldBuilder = schemaBuilder.AddSimpleField("RightOffset", typeof(double));
            fieldBuilder.SetSpec(SpecTypeId.Length);

            // The spacing fields follow the offsets in the same side order: front, back, left,
            // right.
            fieldBuilder = schemaBuilder.AddSimpleField("FrontSpacing", typeof(double));
            fieldBuilder.SetSpec(SpecTypeId.Length);

            fieldBuilder = schemaBuilder.AddSimpleField("BackSpacing", typeof(double));
            fieldBuilder.SetSpec(SpecTypeId.Length);

            fieldBuilder = schemaBuilder.AddSimpleField("LeftSpacing", typeof(double));
            fieldBuilder.SetSpec(SpecTypeId.Length);

            fieldBuilder = schemaBuilder.AddSimpleField("RightSpacing", typeof(double));
            fieldBuilder.SetSpec(SpecTypeId.Length);

            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// Four bools and four Rule strings, one of each per side.
    /// </summary>
    [Obsolete("ExtAutoDimHideOverallSchema is deprecated, please use SchemaProvider.ExtAutoDimHideOverallSchema instead.")]
    public static Schema ExtAutoDimHideOverallSchema()
    {
        Guid v_guid = new Guid("{5dfe8351-a9dc-47b5-86f1-d022169ef214}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{5dfe8351-a9dc-47b5-86f1-d022169ef214}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{5dfe8351-a9dc-47b5-86f1-d022169ef214}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("ExtAutoDimHideOverall");

            // Reassigning fieldBuilder has no effect here. Bool and string fields need no spec.
            var fieldBuilder = schemaBuilder.AddSimpleField("HideFront", typeof(bool));
            fieldBuilder = schemaBuilder.AddSimpleField("HideBack", typeof(bool));
            fieldBuilder = schemaBuilder.AddSimpleField("HideLeft", typeof(bool));
            fieldBuilder = schemaBuilder.AddSimpleField("HideRight", typeof(bool));
            // The Rule strings follow the bools in the same side order: front, back, left, right.
            fieldBuilder = schemaBuilder.AddSimpleField("HideFrontRule", typeof(string));
            fieldBuilder = schemaBuilder.AddSimpleField("HideBackRule", typeof(string));
            fieldBuilder = schemaBuilder.AddSimpleField("HideLeftRule", typeof(string));
            fieldBuilder = schemaBuilder.AddSimpleField("HideRightRule", typeof(string));

            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// Container whose Conditions array holds records built by ExtOpeningAutoDimConditionSchema.
    /// </summary>
    [Obsolete("ExtOpeningAutoDimSchema is deprecated, please use SchemaProvider.ExtOpeningAutoDimSchema instead.")]
    public static Schema ExtOpeningAutoDimSchema()
    {
        Guid v_guid = new Guid("{0651B18A-F04A-41DF-8272-B616443C09ED}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{0651B18A-F04A-41DF-8272-B616443C09ED}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{0651B18A-F04A-41DF-8272-B616443C09ED}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("ExtOpeningAutoDim");
            var fieldBuilder = schemaBuilder.AddArrayField("Conditions", typeof(Entity));
            // This GUID must equal ExtOpeningAutoDimConditionSchema's GUID.
            fieldBuilder.SetSubSchemaGUID(new Guid("{E58FF566-D3D9-4A8E-BE3C-59FFAE2F3EFA}"));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// The condition record. It is registered as ExtOpeningAutoDimConditions, plural, while the
    /// container is ExtOpeningAutoDim.
    /// </summary>
    [Obsolete("ExtOpeningAutoDimConditionSchema is deprecated, please use SchemaProvider.ExtOpeningAutoDimConditionSchema instead.")]
    public static Schema ExtOpeningAutoDimConditionSchema()
    {
        Guid v_guid = new Guid("{E58FF566-D3D9-4A8E-BE3C-59FFAE2F3EFA}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{E58FF566-D3D9-4A8E-BE3C-59FFAE2F3EFA}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{E58FF566-D3D9-4A8E-BE3C-59FFAE2F3EFA}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("ExtOpeningAutoDimConditions");

            // An ElementId for a view, followed by side flags, dimension flags and a rule, all on
            // one record.
            schemaBuilder.AddSimpleField("View", typeof(ElementId));

            // Four bools, one per side, stored independently, so any combination of them can be
            // set on one record.
            schemaBuilder.AddSimpleField("IsFront", typeof(bool));
            schemaBuilder.AddSimpleField("IsBack", typeof(bool));
            schemaBuilder.AddSimpleField("IsLeft", typeof(bool));
            schemaBuilder.AddSimpleField("IsRight", typeof(bool));

            // Three more bools, DimLeft, DimRight and DimCenter, also independent of one another.
            schemaBuilder.AddSimpleField("DimLeft", typeof(bool));
            schemaBuilder.AddSimpleField("DimRight", typeof(bool));
            schemaBuilder.AddSimpleField("DimCenter", typeof(bool));

            // The only string on the record; its text is stored as given.
            schemaBuilder.AddSimpleField("Rule", typeof(string));

            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// Two fields: OffsetLineId as an ElementId and ExteriorOrientation as an int whose values are
    /// set by the writing code.
    /// </summary>
    [Obsolete("InteriorAutoDimLineSchema is deprecated, please use SchemaProvider.InteriorAutoDimLineSchema instead.")]
    public static Schema InteriorAutoDimLineSchema()
    {
        Guid v_guid = new Guid("{18cbf390-46ea-4369-a0fd-5be53d4b433e}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{18cbf390-46ea-4369-a0fd-5be53d4b433e}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{18cbf390-46ea-4369-a0fd-5be53d4b433e}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("InteriorAutoDimLine");

            schemaBuilder.AddSimpleField("OffsetLineId", typeof(ElementId));
            schemaBuilder.AddSimpleField("ExteriorOrientation", typeof(int));

            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// One ElementId named Value, registered as ReferencePlaneSubCategory.
    /// </summary>
    [Obsolete("ReferencePlaneSubCategorySchema is deprecated, please use SchemaProvider.ReferencePlaneSubCategorySchema instead.")]
    public static Schema ReferencePlaneSubCategorySchema()
    {
        Guid v_guid = new Guid("{830C8FC5-3A73-4DEC-AFF9-3C3EB1AD4BA3}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{830C8FC5-3A73-4DEC-AFF9-3C3EB1AD4BA3}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{830C8FC5-3A73-4DEC-AFF9-3C3EB1AD4BA3}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("ReferencePlaneSubCategory");

            schemaBuilder.AddSimpleField("Value", typeof(ElementId));

            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// Container whose Conditions array holds records built by
    /// GlobalParameterOptionConditionSchema.
    /// </summary>
    [Obsolete("GlobalParameterOptionSchema is deprecated, please use SchemaProvider.GlobalParameterOptionSchema instead.")]
    public static Schema GlobalParameterOptionSchema()
    {
        Guid v_guid = new Guid("{1E053A2C-FD36-456C-86AE-70D5E9C32B1E}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{1E053A2C-FD36-456C-86AE-70D5E9C32B1E}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{1E053A2C-FD36-456C-86AE-70D5E9C32B1E}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("GlobalParameterOption");

            var fieldBuilder = schemaBuilder.AddArrayField("Conditions", typeof(Entity));
            // This GUID must equal GlobalParameterOptionConditionSchema's GUID.
            fieldBuilder.SetSubSchemaGUID(new Guid("{0E993A60-7C95-47B3-9B53-BA7ED3529568}"));

            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// Record with two strings, Rule and ValueAsString; the value is kept as text whatever the
    /// global parameter's type.
    /// </summary>
    [Obsolete("GlobalParameterOptionConditionSchema is deprecated, please use SchemaProvider.GlobalParameterOptionConditionSchema instead.")]
    public static Schema GlobalParameterOptionConditionSchema()
    {
        Guid v_guid = new Guid("{0E993A60-7C95-47B3-9B53-BA7ED3529568}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{0E993A60-7C95-47B3-9B53-BA7ED3529568}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{0E993A60-7C95-47B3-9B53-BA7ED3529568}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("GlobalParameterOptionCondition");

            schemaBuilder.AddSimpleField("Rule", typeof(string));
            schemaBuilder.AddSimpleField("ValueAsString", typeof(string));

            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// Container whose Options array holds records built by WorksetOptionSchema.
    /// </summary>
    [Obsolete("WorksetOptionsSchema is deprecated, please use SchemaProvider.WorksetOptionsSchema instead.")]
    public static Schema WorksetOptionsSchema()
    {
        Guid v_guid = new Guid("{4df0f78d-b95c-417c-abb0-41990a9f46c0}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{4df0f78d-b95c-417c-abb0-41990a9f46c0}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{4df0f78d-b95c-417c-abb0-41990a9f46c0}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("WorksetOptions");
            var fieldBuilder = schemaBuilder.AddArrayField("Options", typeof(Entity));
            // This GUID must equal WorksetOptionSchema's GUID.
            fieldBuilder.SetSubSchemaGUID(new Guid("{3a54da8e-87f8-4099-b272-7143fe4aba92}"));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// Record pairing an int WorksetId with a Rule string.
    /// </summary>
    [Obsolete("WorksetOptionSchema is deprecated, please use SchemaProvider.WorksetOptionSchema instead.")]
    public static Schema WorksetOptionSchema()
    {
        Guid v_guid = new Guid("{3a54da8e-87f8-4099-b272-7143fe4aba92}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{3a54da8e-87f8-4099-b272-7143fe4aba92}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{3a54da8e-87f8-4099-b272-7143fe4aba92}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("WorksetOption");

            // WorksetId is stored as int, not as an ElementId.
            schemaBuilder.AddSimpleField("WorksetId", typeof(int));
            schemaBuilder.AddSimpleField("Rule", typeof(string));

            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// One string named Rule and nothing else; no Conditions array, unlike the other option schemas
    /// here.
    /// </summary>
    [Obsolete("ObjectOptionSchema is deprecated, please use SchemaProvider.ObjectOptionSchema instead.")]
    public static Schema ObjectOptionSchema()
    {
        Guid v_guid = new Guid("{E827838D-BECE-4D56-B6E2-17D8DAD1A091}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{E827838D-BECE-4D56-B6E2-17D8DAD1A091}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{E827838D-BECE-4D56-B6E2-17D8DAD1A091}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("ObjectOption");
            schemaBuilder.AddSimpleField("Rule", typeof(string));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// One bool named Value, registered as FlattenedSheets.
    /// </summary>
    [Obsolete("FlattenedSheetSchema is deprecated, please use SchemaProvider.FlattenedSheetSchema instead.")]
    public static Schema FlattenedSheetSchema()
    {
        Guid v_guid = new Guid("{62be0d81-ca1a-4b22-a4dd-d7fe61276196}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{62be0d81-ca1a-4b22-a4dd-d7fe61276196}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{62be0d81-ca1a-4b22-a4dd-d7fe61276196}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("FlattenedSheets");
            schemaBuilder.AddSimpleField("Value", typeof(bool));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// One bool named Value, registered as SheetsByElements, with the same layout as
    /// FlattenedSheets under another GUID.
    /// </summary>
    [Obsolete("SheetsByElementSchema is deprecated, please use SchemaProvider.SheetsByElementSchema instead.")]
    public static Schema SheetsByElementSchema()
    {
        Guid v_guid = new Guid("{22f4a96e-f500-4057-a06c-2a9302cda943}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{22f4a96e-f500-4057-a06c-2a9302cda943}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{22f4a96e-f500-4057-a06c-2a9302cda943}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("SheetsByElements");
            schemaBuilder.AddSimpleField("Value", typeof(bool));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// Container whose Conditions array holds records built by TransformOptionConditionSchema.
    /// </summary>
    [Obsolete("TransformOptionSchema is deprecated, please use SchemaProvider.TransformOptionSchema instead.")]
    public static Schema TransformOptionSchema()
    {
        Guid v_guid = new Guid("{CE5159F9-8BC0-4D4B-BA9E-B31A59BD683D}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{CE5159F9-8BC0-4D4B-BA9E-B31A59BD683D}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{CE5159F9-8BC0-4D4B-BA9E-B31A59BD683D}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("TransformOption");
            var fieldBuilder = schemaBuilder.AddArrayField("Conditions", typeof(Entity));
            // This GUID must equal TransformOptionConditionSchema's GUID.
            fieldBuilder.SetSubSchemaGUID(new Guid("{E2786AD9-62B9-42A2-B005-E22D72B9E990}"));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// One record holds a full transform step: rule, translate flag and offsets, rotation with two
    /// planes and an angle, mirror with a plane, and a copy flag.
    /// </summary>
    [Obsolete("TransformOptionConditionSchema is deprecated, please use SchemaProvider.TransformOptionConditionSchema instead.")]
    public static Schema TransformOptionConditionSchema()
    {
        Guid v_guid = new Guid("{E2786AD9-62B9-42A2-B005-E22D72B9E990}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{E2786AD9-62B9-42A2-B005-E22D72B9E990}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{E2786AD9-62B9-42A2-B005-E22D72B9E990}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("TransformOptionCondition");

            // Rule and the Translate flag come first; the X, Y and Z offsets that follow go with
            // Translate.
            schemaBuilder.AddSimpleField("Rule", typeof(string));
            schemaBuilder.AddSimpleField("Translate", typeof(bool));

            // X, Y and Z are lengths, so they must be read and written with a length unit.
            var fieldBuilder = schemaBuilder.AddSimpleField("X", typeof(double));
            fieldBuilder.SetSpec(SpecTypeId.Length);
            fieldBuilder = schemaBuilder.AddSimpleField("Y", typeof(double));
            fieldBuilder.SetSpec(SpecTypeId.Length); ;
            fieldBuilder = schemaBuilder.AddSimpleField("Z", typeof(double));
            fieldBuilder.SetSpec(SpecTypeId.Length); ;

            // Rotate is a bool beside its two plane ids and the RotateAngle below; all four are
            // stored whether or not Rotate is set.
            schemaBuilder.AddSimpleField("Rotate", typeof(bool));
            // The plane ids are plain ElementId values; the schema does not check that they name
            // planes.
            schemaBuilder.AddSimpleField("RotatePlane1", typeof(ElementId));
            schemaBuilder.AddSimpleField("RotatePlane2", typeof(ElementId));

            // RotateAngle uses the Angle spec. Revit's internal angle unit is radians, so an angle
            // of 90 degrees is stored as about 1.5708.
            fieldBuilder = schemaBuilder.AddSimpleField("RotateAngle", typeof(double));
            fieldBuilder.SetSpec(SpecTypeId.Angle);

            // Mirror with its MirrorPlane id, then Copy, close the record.
            schemaBuilder.AddSimpleField("Mirror", typeof(bool));
            schemaBuilder.AddSimpleField("MirrorPlane", typeof(ElementId));
            schemaBuilder.AddSimpleField("Copy", typeof(bool));

            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// One XYZ field named Value. An XYZ field needs a spec just as a double does; this one uses
    /// Custom, not Length.
    /// </summary>
    [Obsolete("ViewSectionMarkerSchema is deprecated, please use SchemaProvider.ViewSectionMarkerSchema instead.")]
    public static Schema ViewSectionMarkerSchema()
    {
        Guid v_guid = new Guid("{78e233fe-d747-4057-9da8-f7da9fddf945}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{78e233fe-d747-4057-9da8-f7da9fddf945}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{78e233fe-d747-4057-9da8-f7da9fddf945}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("ViewSectionMarker");
            var fieldBuilder = schemaBuilder.AddSimpleField("Value", typeof(XYZ));
            fieldBuilder.SetSpec(SpecTypeId.Custom);
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// Same single-XYZ layout with the Custom spec as ViewSectionMarker, under its own GUID.
    /// </summary>
    [Obsolete("AuthoredViewOriginSchema is deprecated, please use SchemaProvider.AuthoredViewOriginSchema instead.")]
    public static Schema AuthoredViewOriginSchema()
    {
        Guid v_guid = new Guid("{6b1d9c72-2f84-4a3e-9c15-8d47e0b3a5f1}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{6b1d9c72-2f84-4a3e-9c15-8d47e0b3a5f1}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{6b1d9c72-2f84-4a3e-9c15-8d47e0b3a5f1}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("AuthoredViewOrigin");
            var fieldBuilder = schemaBuilder.AddSimpleField("Value", typeof(XYZ));
            fieldBuilder.SetSpec(SpecTypeId.Custom);
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// Container whose Conditions array holds records built by PropertyOptionConditionSchema.
    /// BatchPropertyOptionSchema also nests one entity of this schema in its PropertyOption field.
    /// </summary>
    [Obsolete("PropertyOptionSchema is deprecated, please use SchemaProvider.PropertyOptionSchema instead.")]
    public static Schema PropertyOptionSchema()
    {
        Guid v_guid = new Guid("{0F63B8B0-B5BB-436C-AAB1-B9A18AE37EC7}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{0F63B8B0-B5BB-436C-AAB1-B9A18AE37EC7}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{0F63B8B0-B5BB-436C-AAB1-B9A18AE37EC7}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("PropertyOption");
            var fieldBuilder = schemaBuilder.AddArrayField("Conditions", typeof(Entity));
            // This GUID must equal PropertyOptionConditionSchema's GUID.
            fieldBuilder.SetSubSchemaGUID(new Guid("{796E958A-EEC3-49BC-8A94-51540AAF6D9E}"));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// Record with a Rule string, a ParameterId and the value both as an ElementId and as a string.
    /// </summary>
    [Obsolete("PropertyOptionConditionSchema is deprecated, please use SchemaProvider.PropertyOptionConditionSchema instead.")]
    public static Schema PropertyOptionConditionSchema()
    {
        Guid v_guid = new Guid("{796E958A-EEC3-49BC-8A94-51540AAF6D9E}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{796E958A-EEC3-49BC-8A94-51540AAF6D9E}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{796E958A-EEC3-49BC-8A94-51540AAF6D9E}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("PropertyOptionCondition");
            schemaBuilder.AddSimpleField("Rule", typeof(string));
            schemaBuilder.AddSimpleField("ParameterId", typeof(ElementId));
            // The value is stored in two fields, AsElementId and AsString, so each record carries
            // both slots.
            schemaBuilder.AddSimpleField("AsElementId", typeof(ElementId));
            schemaBuilder.AddSimpleField("AsString", typeof(string));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// Container whose Conditions array holds records built by LinkedFileOptionConditionSchema.
    /// </summary>
    [Obsolete("LinkedFileOptionSchema is deprecated, please use SchemaProvider.LinkedFileOptionSchema instead.")]
    public static Schema LinkedFileOptionSchema()
    {
        Guid v_guid = new Guid("{de7f0b5e-345f-4f48-9c4c-3f08f2f79220}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{de7f0b5e-345f-4f48-9c4c-3f08f2f79220}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{de7f0b5e-345f-4f48-9c4c-3f08f2f79220}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("LinkedFileOption");
            var fieldBuilder = schemaBuilder.AddArrayField("Conditions", typeof(Entity));
            // This GUID must equal LinkedFileOptionConditionSchema's GUID.
            fieldBuilder.SetSubSchemaGUID(new Guid("{f5d6ea7d-94fd-4039-987e-df1085beba32}"));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// Record with a Rule, two file address strings and a bool flag.
    /// </summary>
    [Obsolete("LinkedFileOptionConditionSchema is deprecated, please use SchemaProvider.LinkedFileOptionConditionSchema instead.")]
    public static Schema LinkedFileOptionConditionSchema()
    {
        Guid v_guid = new Guid("{f5d6ea7d-94fd-4039-987e-df1085beba32}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{f5d6ea7d-94fd-4039-987e-df1085beba32}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{f5d6ea7d-94fd-4039-987e-df1085beba32}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("LinkedFileOptionCondition");
            schemaBuilder.AddSimpleField("Rule", typeof(string));
            schemaBuilder.AddSimpleField("FileAddress", typeof(string));
            schemaBuilder.AddSimpleField("NewFileAddress", typeof(string));
            // Readers must use the field name exactly as written here, Ischecked.
            schemaBuilder.AddSimpleField("Ischecked", typeof(bool));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// Top of a three-level nest: its Options array holds BatchPropertyOption records, each of
    /// which holds one PropertyOption entity and a Filters array of filter entities.
    /// </summary>
    [Obsolete("BatchPropertyOptionsSchema is deprecated, please use SchemaProvider.BatchPropertyOptionsSchema instead.")]
    public static Schema BatchPropertyOptionsSchema()
    {
        Guid v_guid = new Guid("{578AF20B-2F03-4C6D-9196-2EC8FC5C8F2E}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{578AF20B-2F03-4C6D-9196-2EC8FC5C8F2E}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{578AF20B-2F03-4C6D-9196-2EC8FC5C8F2E}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("BatchPropertyOptions");
            var fieldBuilder = schemaBuilder.AddArrayField("Options", typeof(Entity));
            // This GUID must equal BatchPropertyOptionSchema's GUID.
            fieldBuilder.SetSubSchemaGUID(new Guid("{1817DAEC-7C55-4374-BC9F-013750219941}"));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// Record for one batch option. Tracing the nest: this record's PropertyOption field is one
    /// PropertyOption entity whose Conditions array holds PropertyOptionCondition records, and its
    /// Filters array holds BatchPropertyOptionFilter entities with their own Conditions.
    /// </summary>
    [Obsolete("BatchPropertyOptionSchema is deprecated, please use SchemaProvider.BatchPropertyOptionSchema instead.")]
    public static Schema BatchPropertyOptionSchema()
    {
        Guid v_guid = new Guid("{1817DAEC-7C55-4374-BC9F-013750219941}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{1817DAEC-7C55-4374-BC9F-013750219941}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{1817DAEC-7C55-4374-BC9F-013750219941}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("BatchPropertyOption");
            // A Guid is stored per option, and IncludeBatchOptions and ExcludeBatchOptions hold
            // Guid arrays.
            schemaBuilder.AddSimpleField("GUID", typeof(System.Guid));
            schemaBuilder.AddSimpleField("Name", typeof(string));
            schemaBuilder.AddSimpleField("Category", typeof(ElementId));
            // IsDisabled is a plain bool stored on every record.
            schemaBuilder.AddSimpleField("IsDisabled", typeof(bool));
            var fieldBuilder = schemaBuilder.AddSimpleField("PropertyOption", typeof(Entity));
            // A single Entity field, not an array. Its GUID must equal PropertyOptionSchema's
            // GUID.
            fieldBuilder.SetSubSchemaGUID(new Guid("{0F63B8B0-B5BB-436C-AAB1-B9A18AE37EC7}"));
            fieldBuilder = schemaBuilder.AddArrayField("Filters", typeof(Entity));
            // This GUID must equal BatchPropertyOptionFilterSchema's GUID.
            fieldBuilder.SetSubSchemaGUID(new Guid("{E13E0843-BB6D-4362-9B76-9D2CCDA158A5}"));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// Filter record whose Conditions array holds records built by
    /// BatchPropertyOptionFilterConditionSchema.
    /// </summary>
    [Obsolete("BatchPropertyOptionFilterSchema is deprecated, please use SchemaProvider.BatchPropertyOptionFilterSchema instead.")]
    public static Schema BatchPropertyOptionFilterSchema()
    {
        Guid v_guid = new Guid("{E13E0843-BB6D-4362-9B76-9D2CCDA158A5}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{E13E0843-BB6D-4362-9B76-9D2CCDA158A5}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{E13E0843-BB6D-4362-9B76-9D2CCDA158A5}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("BatchPropertyOptionFilter");
            var fieldBuilder = schemaBuilder.AddArrayField("Conditions", typeof(Entity));
            // This GUID must equal BatchPropertyOptionFilterConditionSchema's GUID.
            fieldBuilder.SetSubSchemaGUID(new Guid("{4EEC1D08-BBB0-4ED9-82C7-F4DBFD8C7790}"));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// Condition record: a ParameterId, an IsEqual flag and a value held both as an ElementId and
    /// as a string.
    /// </summary>
    [Obsolete("BatchPropertyOptionFilterConditionSchema is deprecated, please use SchemaProvider.BatchPropertyOptionFilterConditionSchema instead.")]
    public static Schema BatchPropertyOptionFilterConditionSchema()
    {
        Guid v_guid = new Guid("{4EEC1D08-BBB0-4ED9-82C7-F4DBFD8C7790}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{4EEC1D08-BBB0-4ED9-82C7-F4DBFD8C7790}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{4EEC1D08-BBB0-4ED9-82C7-F4DBFD8C7790}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("BatchPropertyOptionFilterCondition");
            schemaBuilder.AddSimpleField("ParameterId", typeof(ElementId));
            // IsEqual is a bool, so a condition compares for equality or its opposite; it has no
            // other comparison modes.
            schemaBuilder.AddSimpleField("IsEqual", typeof(bool));
            schemaBuilder.AddSimpleField("AsElementId", typeof(ElementId));
            schemaBuilder.AddSimpleField("AsString", typeof(string));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// One Guid array named GUIDS, read with Get&lt;IList&lt;Guid&gt;&gt;("GUIDS"); its items can
    /// hold values of the GUID field on BatchPropertyOption records.
    /// </summary>
    [Obsolete("IncludeBatchOptionsSchema is deprecated, please use SchemaProvider.IncludeBatchOptionsSchema instead.")]
    public static Schema IncludeBatchOptionsSchema()
    {
        Guid v_guid = new Guid("{B2C369C5-7676-4806-9A91-85FEADCA2029}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{B2C369C5-7676-4806-9A91-85FEADCA2029}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{B2C369C5-7676-4806-9A91-85FEADCA2029}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("IncludeBatchOptions");
            schemaBuilder.AddArrayField("GUIDS", typeof(System.Guid));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// Same Guid array layout as IncludeBatchOptions, under its own GUID and name.
    /// </summary>
    [Obsolete("ExcludeBatchOptionsSchema is deprecated, please use SchemaProvider.ExcludeBatchOptionsSchema instead.")]
    public static Schema ExcludeBatchOptionsSchema()
    {
        Guid v_guid = new Guid("{4DC41746-ACAB-4045-9EB6-2B3A33ED8026}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{4DC41746-ACAB-4045-9EB6-2B3A33ED8026}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{4DC41746-ACAB-4045-9EB6-2B3A33ED8026}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("ExcludeBatchOptions");
            schemaBuilder.AddArrayField("GUIDS", typeof(System.Guid));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// Container whose Conditions array holds records built by TextOptionConditionSchema.
    /// </summary>
    [Obsolete("TextOptionSchema is deprecated, please use SchemaProvider.TextOptionSchema instead.")]
    public static Schema TextOptionSchema()
    {
        Guid v_guid = new Guid("{BAC6900B-EE7F-4617-AB6B-1396CADD361E}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{BAC6900B-EE7F-4617-AB6B-1396CADD361E}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{BAC6900B-EE7F-4617-AB6B-1396CADD361E}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("TextOption");
            var fieldBuilder = schemaBuilder.AddArrayField("Conditions", typeof(Entity));
            // This GUID must equal TextOptionConditionSchema's GUID.
            fieldBuilder.SetSubSchemaGUID(new Guid("{68F77979-3722-4F19-8E00-224946416A8B}"));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// Record with a Rule, the text split into Prefix, Text and Suffix, and a ReplaceText flag.
    /// </summary>
    [Obsolete("TextOptionConditionSchema is deprecated, please use SchemaProvider.TextOptionConditionSchema instead.")]
    public static Schema TextOptionConditionSchema()
    {
        Guid v_guid = new Guid("{68F77979-3722-4F19-8E00-224946416A8B}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{68F77979-3722-4F19-8E00-224946416A8B}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{68F77979-3722-4F19-8E00-224946416A8B}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("TextOptionCondition");

            schemaBuilder.AddSimpleField("Rule", typeof(string));
            schemaBuilder.AddSimpleField("Prefix", typeof(string));
            schemaBuilder.AddSimpleField("Text", typeof(string));
            schemaBuilder.AddSimpleField("Suffix", typeof(string));
            // ReplaceText is stored beside the three strings, so every record carries it.
            schemaBuilder.AddSimpleField("ReplaceText", typeof(bool));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// Same old-or-new choice for ObjectOptionLabel as the other label methods.
    /// </summary>
    [Obsolete("ObjectOptionLabelSchema is deprecated, please use SchemaProvider.ObjectOptionLabelSchema instead.")]
    public static Schema ObjectOptionLabelSchema(Element element = null)
    {
        // Built fieldless, so a caller given this schema can test for the entity but read no Value
        // from it.
        Schema schemaOld_ObjectOptionLabel = GetSchema(oldGuid_ObjectOptionLabel, nameSchema_ObjectOptionLabel, false);

        if (element != null && element.GetEntity(schemaOld_ObjectOptionLabel).IsValid())
            return schemaOld_ObjectOptionLabel;

        return GetSchema(newGuid_ObjectOptionLabel, nameSchema_ObjectOptionLabel, true);
    }

    /// <summary>
    /// Same old-or-new choice for PropertyOptionLabel.
    /// </summary>
    [Obsolete("PropertyOptionLabelSchema is deprecated, please use SchemaProvider.PropertyOptionLabelSchema instead.")]
    public static Schema PropertyOptionLabelSchema(Element element = null)
    {
        Schema schemaOld_PropertyOptionLabel = GetSchema(oldGuid_PropertyOptionLabel, nameSchema_PropertyOptionLabel, false);

        if (element != null && element.GetEntity(schemaOld_PropertyOptionLabel).IsValid())
            return schemaOld_PropertyOptionLabel;

        return GetSchema(newGuid_PropertyOptionLabel, nameSchema_PropertyOptionLabel, true);
    }

    /// <summary>
    /// Same old-or-new choice for LinkedFileOptionLabel.
    /// </summary>
    [Obsolete("LinkedFileOptionLabelSchema is deprecated, please use SchemaProvider.LinkedFileOptionLabelSchema instead.")]
    public static Schema LinkedFileOptionLabelSchema(Element element = null)
    {
        Schema schemaOld_LinkedFileOptionLabel = GetSchema(oldGuid_LinkedFileOptionLabel, nameSchema_LinkedFileOptionLabel, false);

        if (element != null && element.GetEntity(schemaOld_LinkedFileOptionLabel).IsValid())
            return schemaOld_LinkedFileOptionLabel;

        return GetSchema(newGuid_LinkedFileOptionLabel, nameSchema_LinkedFileOptionLabel, true);
    }

    /// <summary>
    /// Same old-or-new choice for TextOptionLabel.
    /// </summary>
    [Obsolete("TextOptionLabelSchema is deprecated, please use SchemaProvider.TextOptionLabelSchema instead.")]
    public static Schema TextOptionLabelSchema(Element element = null)
    {
        Schema schemaOld_TextOptionLabel = GetSchema(oldGuid_TextOptionLabel, nameSchema_TextOptionLabel, false);

        if (element != null && element.GetEntity(schemaOld_TextOptionLabel).IsValid())
            return schemaOld_TextOptionLabel;

        return GetSchema(newGuid_TextOptionLabel, nameSchema_TextOptionLabel, true);
    }

    /// <summary>
    /// Same old-or-new choice for TransformOptionLabel.
    /// </summary>
    [Obsolete("TransformOptionLabelSchema is deprecated, please use SchemaProvider.TransformOptionLabelSchema instead.")]
    public static Schema TransformOptionLabelSchema(Element element = null)
    {
        Schema schemaOld_TransformOptionLabel = GetSchema(oldGuid_TransformOptionLabel, nameSchema_TransformOptionLabel, false);

        if (element != null && element.GetEntity(schemaOld_TransformOptionLabel).IsValid())
            return schemaOld_TransformOptionLabel;

        return GetSchema(newGuid_TransformOptionLabel, nameSchema_TransformOptionLabel, true);
    }

    /// <summary>
    /// Same old-or-new choice for ExtOpeningAutoDimLabel.
    /// </summary>
    [Obsolete("ExtOpeningAutoDimLabelSchema is deprecated, please use SchemaProvider.ExtOpeningAutoDimLabelSchema instead.")]
    public static Schema ExtOpeningAutoDimLabelSchema(Element element = null)
    {
        Schema schemaOld_ExtOpeningAutoDimLabel = GetSchema(oldGuid_ExtOpeningAutoDimLabel, nameSchema_ExtOpeningAutoDimLabel, false);

        if (element != null && element.GetEntity(schemaOld_ExtOpeningAutoDimLabel).IsValid())
            return schemaOld_ExtOpeningAutoDimLabel;

        return GetSchema(newGuid_ExtOpeningAutoDimLabel, nameSchema_ExtOpeningAutoDimLabel, true);
    }

    /// <summary>
    /// Same old-or-new choice for IntAutoDimLineLabels; the old GUID here is one of the lowercase
    /// constants.
    /// </summary>
    [Obsolete("IntAutoDimLineLabelsSchema is deprecated, please use SchemaProvider.IntAutoDimLineLabelsSchema instead.")]
    public static Schema IntAutoDimLineLabelsSchema(Element element = null)
    {
        // Passing the constant itself keeps the lowercase spelling that GetSchema's ordinal check
        // needs.
        Schema schemaOld_IntAutoDimLineLabels = GetSchema(oldGuid_IntAutoDimLineLabels, nameSchema_IntAutoDimLineLabels, false);

        if (element != null && element.GetEntity(schemaOld_IntAutoDimLineLabels).IsValid())
            return schemaOld_IntAutoDimLineLabels;

        return GetSchema(newGuid_IntAutoDimLineLabels, nameSchema_IntAutoDimLineLabels, true);
    }

    /// <summary>
    /// Same old-or-new choice for IntAutoDimWallOverrideLabel, whose old GUID is also lowercase.
    /// </summary>
    [Obsolete("IntAutoDimWallOverrideLabelSchema is deprecated, please use SchemaProvider.IntAutoDimWallOverrideLabelSchema instead.")]
    public static Schema IntAutoDimWallOverrideLabelSchema(Element element = null)
    {
        Schema schemaOld_IntAutoDimWallOverrideLabel = GetSchema(oldGuid_IntAutoDimWallOverrideLabel, nameSchema_IntAutoDimWallOverrideLabel, false);

        if (element != null && element.GetEntity(schemaOld_IntAutoDimWallOverrideLabel).IsValid())
            return schemaOld_IntAutoDimWallOverrideLabel;

        return GetSchema(newGuid_IntAutoDimWallOverrideLabel, nameSchema_IntAutoDimWallOverrideLabel, true);
    }

    /// <summary>
    /// Same old-or-new choice for ScopeBoxOptionLabel, the last of the fourteen label methods.
    /// </summary>
    [Obsolete("ScopeBoxOptionLabelSchema is deprecated, please use SchemaProvider.ScopeBoxOptionLabelSchema instead.")]
    public static Schema ScopeBoxOptionLabelSchema(Element element = null)
    {
        Schema schemaOld_ScopeBoxOptionLabel = GetSchema(oldGuid_ScopeBoxOptionLabel, nameSchema_ScopeBoxOptionLabel, false);

        if (element != null && element.GetEntity(schemaOld_ScopeBoxOptionLabel).IsValid())
            return schemaOld_ScopeBoxOptionLabel;

        return GetSchema(newGuid_ScopeBoxOptionLabel, nameSchema_ScopeBoxOptionLabel, true);
    }

    /// <summary>
    /// Container whose Conditions array holds records built by ScopeBoxOptionConditionSchema.
    /// </summary>
    [Obsolete("ScopeBoxOptionSchema is deprecated, please use SchemaProvider.ScopeBoxOptionSchema instead.")]
    public static Schema ScopeBoxOptionSchema()
    {
        Guid v_guid = new Guid("{28CE066A-A032-4C94-A581-0E0C6870D3D6}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{28CE066A-A032-4C94-A581-0E0C6870D3D6}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{28CE066A-A032-4C94-A581-0E0C6870D3D6}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("ScopeBoxOption");

            var v_fieldBuilder = schemaBuilder.AddArrayField("Conditions", typeof(Entity));
            // This GUID must equal ScopeBoxOptionConditionSchema's GUID.
            v_fieldBuilder.SetSubSchemaGUID(new Guid("{93273BEA-8D81-4086-AFE8-0FB0784312C1}"));

            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// Record with a Rule and four plane ids, FromPlane1 and FromPlane2 then ToPlane1 and ToPlane2.
    /// </summary>
    [Obsolete("ScopeBoxOptionConditionSchema is deprecated, please use SchemaProvider.ScopeBoxOptionConditionSchema instead.")]
    public static Schema ScopeBoxOptionConditionSchema()
    {
        Guid v_guid = new Guid("{93273BEA-8D81-4086-AFE8-0FB0784312C1}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{93273BEA-8D81-4086-AFE8-0FB0784312C1}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{93273BEA-8D81-4086-AFE8-0FB0784312C1}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("ScopeBoxOptionCondition");

            schemaBuilder.AddSimpleField("Rule", typeof(string));
            schemaBuilder.AddSimpleField("FromPlane1", typeof(ElementId));
            schemaBuilder.AddSimpleField("FromPlane2", typeof(ElementId));
            schemaBuilder.AddSimpleField("ToPlane1", typeof(ElementId));
            schemaBuilder.AddSimpleField("ToPlane2", typeof(ElementId));

            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// One string named Value. The registered name keeps the Schema suffix, AutoGenerateCodeSchema.
    /// </summary>
    [Obsolete("AutoGenerateCodeSchema is deprecated, please use SchemaProvider.AutoGenerateCodeSchema instead.")]
    public static Schema AutoGenerateCodeSchema()
    {
        Guid v_guid = new Guid("{266F0E81-3543-4A66-A6C0-C89954F5EA91}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{266F0E81-3543-4A66-A6C0-C89954F5EA91}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{266F0E81-3543-4A66-A6C0-C89954F5EA91}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("AutoGenerateCodeSchema");

            schemaBuilder.AddSimpleField("Value", typeof(string));

            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }
    /// <summary>
    /// Looks up or creates one of the fourteen label-style schemas listed in GetListSchemaUpgrade.
    /// Only GUID strings from that list are accepted, so any other string throws ArgumentException
    /// before anything is looked up or registered. The useNewSchema flag decides the layout. When
    /// false, the schema is built with no fields, which is the layout read under the old GUIDs.
    /// When true, it gets a single bool field named "Value". Whichever layout a GUID is first built
    /// with becomes its identity in the session, so one GUID must always be passed with the same
    /// flag. The label methods do this by pairing old GUIDs with false and new GUIDs with true.
    /// </summary>
    private static Schema GetSchema(string guid, string schemaName, bool useNewSchema)
    {
        var listSchemaUpgrade = GetListSchemaUpgrade();

        // The match is ordinal and case-sensitive. The guid argument must be one of the constants
        // exactly as written, with its braces and letter case, even though new Guid would parse
        // other spellings to the same value. For example, oldGuid_ExportFBXView passes only in its
        // lowercase form.
        bool isValidGuid = listSchemaUpgrade.Any(tuple =>
            string.Equals(tuple.Item2, guid, StringComparison.Ordinal) ||
            string.Equals(tuple.Item3, guid, StringComparison.Ordinal));

        // This guard keeps the generic builder from registering arbitrary GUIDs under an unrelated
        // name and field layout.
        if (!isValidGuid)
            throw new ArgumentException("Invalid schema GUID. Only schemas from GetListSchemaUpgrade are allowed.");

        // This parse cannot fail, since every string that passed the check above is one of the
        // constants.
        Guid v_guid = new Guid(guid);
        // Schema.Lookup returns null when the GUID is not registered in the session, so the null
        // case falls through to building it. A schema that exists is returned unchanged, even if
        // it was registered with a layout other than the one useNewSchema asks for.
        if ((Schema.Lookup(v_guid) is Schema))
        {
            // Lookup runs a second time on a freshly parsed Guid and resolves the same schema the
            // test found.
            return Schema.Lookup(new Guid(guid));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid(guid));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            // Only the GUID was checked against the list, so schemaName is used as given; the
            // label methods always pass the name from the same tuple.
            schemaBuilder.SetSchemaName(schemaName);

            // With no field added, Finish yields an empty schema. Such a schema can only tell
            // whether an element carries an entity of it, which is how the label methods use the
            // old GUIDs.
            if (useNewSchema)
                schemaBuilder.AddSimpleField("Value", typeof(bool));
            // Finish registers the schema, so the old and the new GUID of a pair each keep
            // whichever layout their first call chose.
            return schemaBuilder.Finish();
        }
    }

    /// <summary>
    /// Two ElementId fields, ToPlane1Id and ToPlane2Id, registered as RdoConverterSettings.
    /// </summary>
    [Obsolete("RdoConverterSettingsSchema is deprecated, please use SchemaProvider.RdoConverterSettingsSchema instead.")]
    public static Schema RdoConverterSettingsSchema()
    {
        Guid v_guid = new Guid("{A3F7C2D1-84E6-4B9A-BC31-5D2E7F0A9C48}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{A3F7C2D1-84E6-4B9A-BC31-5D2E7F0A9C48}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{A3F7C2D1-84E6-4B9A-BC31-5D2E7F0A9C48}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("RdoConverterSettings");
            schemaBuilder.AddSimpleField("ToPlane1Id", typeof(ElementId));
            schemaBuilder.AddSimpleField("ToPlane2Id", typeof(ElementId));
            return schemaBuilder.Finish();
        }
    }

    /// <summary>
    /// Unlike most members here, this method is not marked Obsolete. It stores one string,
    /// "DisplayMode".
    /// </summary>
    public static Schema GarbeRenTableSchema()
    {
        Guid v_guid = new Guid("{D4A2F8E1-7B3C-4D5E-9A1F-6C8B0E2D4F7A}");
        if ((Schema.Lookup(v_guid) is Schema))
        {
            return Schema.Lookup(new Guid("{D4A2F8E1-7B3C-4D5E-9A1F-6C8B0E2D4F7A}"));
        }
        else
        {
            SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{D4A2F8E1-7B3C-4D5E-9A1F-6C8B0E2D4F7A}"));
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("GarbeRenTable");
            // The only field; readers fetch it with Get<string>("DisplayMode").
            schemaBuilder.AddSimpleField("DisplayMode", typeof(string));
            return schemaBuilder.Finish();
        }
    }

    /// <summary>
    /// One string field named Value. MultiFamilyTools reads and writes JSON text under a field of
    /// that same name, through the schema that SchemaProvider returns.
    /// </summary>
    [Obsolete("MultiFamilySolveDataSchema is deprecated, please use SchemaProvider.MultiFamilySolveDataSchema instead.")]
    public static Schema MultiFamilySolveDataSchema()
    {
        Guid guid = new Guid("{88506091-5136-4598-B6CD-5A9924AA6E3E}");
        // The pattern variable captures the lookup result, so an existing schema is returned
        // without a second lookup.
        if (Schema.Lookup(guid) is Schema schema)
        {
            return schema;
        }
        else
        {
            // The builder reuses the parsed guid, so the built schema and the lookup above always
            // refer to the same GUID.
            var schemaBuilder = new SchemaBuilder(guid);
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
            schemaBuilder.SetSchemaName("MultiFamilySolveData");
            schemaBuilder.AddSimpleField("Value", typeof(string));
            Schema returnValue = schemaBuilder.Finish();
            return returnValue;
        }
    }

    /// <summary>
    /// One string field named GridSettings, registered as VillageGridSettings.
    /// </summary>
    [Obsolete("VillageGridSettingsSchema is deprecated, please use SchemaProvider.VillageGridSettingsSchema instead.")]
    public static Schema VillageGridSettingsSchema()
    {
        Guid guid = new Guid("{B7E4A1D3-92F6-4C8B-A5D1-3E7F9B2C6A48}");
        // Matches any non-null result, so an existing schema is returned without a second lookup.
        if (Schema.Lookup(guid) is { } existingSchema)
            return existingSchema;

        var schemaBuilder = new SchemaBuilder(guid);
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("VillageGridSettings");
        schemaBuilder.AddSimpleField("GridSettings", typeof(string));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// One string field named QuadrantData, built the same way as VillageGridSettingsSchema under
    /// its own GUID.
    /// </summary>
    [Obsolete("VillageQuadrantDataSchema is deprecated, please use SchemaProvider.VillageQuadrantDataSchema instead.")]
    public static Schema VillageQuadrantDataSchema()
    {
        Guid guid = new Guid("{C8F5B2E4-A3D7-4E9C-B6E2-4F8A0C3D7B59}");
        if (Schema.Lookup(guid) is { } existingSchema)
            return existingSchema;

        var schemaBuilder = new SchemaBuilder(guid);
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("VillageQuadrantData");
        schemaBuilder.AddSimpleField("QuadrantData", typeof(string));
        return schemaBuilder.Finish();
    }
}
