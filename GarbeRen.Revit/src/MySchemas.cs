/*
 * Defines Revit extensible-storage schemas under fixed GUIDs and registers them, with one static
 * accessor for each schema. Most accessors follow one pattern. They look the GUID up with
 * Schema.Lookup and return the registered schema if there is one; otherwise they build it with
 * public read and write access, a name and its fields, then register it through Finish. Fourteen
 * accessors instead take an optional element and choose between a field-less older schema and a
 * newer one that holds a bool Value, both obtained through GetSchema, which only accepts GUIDs
 * listed in GetListSchemaUpgrade. Container schemas hold Entity fields whose subschema GUID must
 * equal the GUID that another accessor here builds, so each parent and child pair has to be kept
 * in step.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;

namespace GarbeRen.Revit;

/// <summary>
/// Has only static members and keeps no state of its own. Every schema lives in Revit's in-memory
/// registry keyed by GUID, so once an accessor has registered a schema, later calls from any
/// document get the same registered definition back instead of building a new one.
/// </summary>
public sealed class MySchemas
{
    /// <summary>
    /// Builds a new list on every call, so each GetSchema call allocates and scans it afresh. Item1
    /// is a schema name, Item2 the GUID of the older, field-less schema and Item3 the GUID of the
    /// newer schema with a bool Value. That mapping follows from how the element-aware accessors
    /// pass them, the first with false and the second with true. GetSchema never reads Item1; only
    /// the two GUID columns decide which schemas it may build.
    /// </summary>
    private static List<Tuple<string, string, string>> GetListSchemaUpgrade()
    {
        // Each of the fourteen rows matches one element-aware accessor below and one nameSchema_
        // constant. The GUID text in a row must match the text in its accessor character for
        // character, including braces and letter case, because GetSchema compares strings rather
        // than parsed Guid values. Some rows use lowercase hex, and their accessors pass the same
        // lowercase text, so copying a GUID in another case would make GetSchema reject it.
        List<Tuple<string, string, string>> source = new List<Tuple<string, string, string>>()
    {
      Tuple.Create<string, string, string>("LotViewSheetSet", "{130A1AB9-DCE6-41AB-953D-D1EC553C5E6A}", "{69076CCE-B02C-401B-9B4B-F292B3ED4572}"),
      Tuple.Create<string, string, string>("SolveView", "{6CB8573E-800F-4F02-9A6D-28728EF52290}", "{ED85C993-96AD-40A9-BEC4-A53EDD5AED2B}"),
      Tuple.Create<string, string, string>("ExportView", "{5B3FD02B-09FE-46FF-8B1E-703CD3CC69D0}", "{D6781A0D-F0A2-4A56-9076-31A620E7F1EF}"),
      Tuple.Create<string, string, string>("ExportFBXView", "{25fbf45e-ff1b-45b5-8fe4-0bdc1a2de646}", "{FB576E1D-6263-4D9A-BBEE-245F386968AE}"),
      Tuple.Create<string, string, string>("ExportIFCView", "{4A553AEC-D9F2-4130-A2B8-547E9AD609DE}", "{80BC6C5E-C588-4BFC-BA9E-91527542570C}"),
      Tuple.Create<string, string, string>("ObjectOptionLabel", "{8D2259DA-1A5B-405A-B254-D0657B284BEE}", "{E4E00C1E-6605-422B-9890-EF29DF40956E}"),
      Tuple.Create<string, string, string>("PropertyOptionLabel", "{E894A214-B191-4A86-8B29-8841B6990D31}", "{D801EADC-C2F8-4771-90FC-2B7C1596A5E8}"),
      Tuple.Create<string, string, string>("LinkedFileOptionLabel", "{236D3FFB-16D3-43E2-BECB-3CF1AF009DDD}", "{CD13B309-A31F-412A-BCE3-8D8D28442846}"),
      Tuple.Create<string, string, string>("TextOptionLabel", "{53529873-E8A8-4BAC-8435-9F20C6C4E746}", "{27D0F3E2-9C50-4A7D-987A-F8CFE5687F56}"),
      Tuple.Create<string, string, string>("TransformOptionLabel", "{96F4249C-0D82-4AC9-B36A-0C2A4D379491}", "{8DF25213-F606-4387-A2BB-FAFBBBBDE1DE}"),
      Tuple.Create<string, string, string>("ExtOpeningAutoDimLabel", "{94EB0793-060B-441C-8FA0-5E9D3933DA3B}", "{7D2188D2-6B9E-4D96-8F01-C7B2733358D3}"),
      Tuple.Create<string, string, string>("IntAutoDimLineLabels", "{ba8b303d-58e7-4a39-8b5c-117f3d7b2bab}", "{0A224B2C-A48D-4CDE-BFF0-742B4CE29B5B}"),
      Tuple.Create<string, string, string>("IntAutoDimWallOverrideLabel", "{8626f72a-ba1c-46b9-a012-0a1476a6ee6f}", "{9C5DA193-C25D-4964-AA16-4C948851290D}"),
      Tuple.Create<string, string, string>("ScopeBoxOptionLabel", "{EC60853C-7D67-4B0B-81DD-44CB8A24B487}", "{FD1C7306-1383-420B-BBEC-9F9FF5FDC7D5}")
    };
        // Returned as a fresh list, so a caller that changes it cannot affect later calls or the
        // check in GetSchema.
        return source;
    }

    /// <summary>
    /// These constants repeat the Item1 names of GetListSchemaUpgrade one for one, and the names
    /// the element-aware accessors pass to SetSchemaName. Each accessor sets its schema name from
    /// its own string literal, so editing a constant alone does not rename any registered schema.
    /// </summary>
    public const string nameSchema_LotViewSheetSet = "LotViewSheetSet";

    public const string nameSchema_SolveView = "SolveView";

    public const string nameSchema_ExportView = "ExportView";

    public const string nameSchema_ExportFBXView = "ExportFBXView";

    public const string nameSchema_ExportIFCView = "ExportIFCView";

    public const string nameSchema_ObjectOptionLabel = "ObjectOptionLabel";

    public const string nameSchema_PropertyOptionLabel = "PropertyOptionLabel";

    public const string nameSchema_LinkedFileOptionLabel = "LinkedFileOptionLabel";

    public const string nameSchema_TextOptionLabel = "TextOptionLabel";

    public const string nameSchema_TransformOptionLabel = "TransformOptionLabel";

    public const string nameSchema_ExtOpeningAutoDimLabel = "ExtOpeningAutoDimLabel";

    public const string nameSchema_IntAutoDimLineLabels = "IntAutoDimLineLabels";

    public const string nameSchema_IntAutoDimWallOverrideLabel = "IntAutoDimWallOverrideLabel";

    public const string nameSchema_ScopeBoxOptionLabel = "ScopeBoxOptionLabel";

    /// <summary>
    /// Returns the schema for one of the listed GUIDs and creates it on first use. It first checks
    /// the GUID against GetListSchemaUpgrade. It then returns any schema already registered under
    /// that GUID unchanged. Only when there is none does it build one with public access, the given
    /// name and, if useNewSchema is true, a single bool field named Value. Example: the older
    /// LotViewSheetSet GUID with false yields a schema with no fields; the newer GUID with true
    /// yields one whose only field is Value.
    /// </summary>
    private static Schema GetSchema(string guid, string schemaName, bool useNewSchema)
    {
        // Chi cho phep cac schema duoc khai bao trong GetListSchemaUpgrade
        var allowed = GetListSchemaUpgrade().Any(t => t.Item2 == guid || t.Item3 == guid);
        // The test is ordinal string equality, not Guid equality. The same GUID written without
        // braces or in another letter case fails here and throws ArgumentException before any
        // lookup or registration happens. A GUID from either column passes, so the useNewSchema
        // flag, not the column, decides whether a Value field is added on first creation.
        if (!allowed)
            throw new ArgumentException("Invalid schema GUID. Only schemas from GetListSchemaUpgrade are allowed.");

        // A registered schema is returned as it is, even when useNewSchema disagrees with its
        // fields. A registered definition cannot be changed, so its fields are fixed by whichever
        // call built it first in the session.
        Schema schema = Schema.Lookup(new Guid(guid));
        if (schema != null)
        {
            return schema;
        }
        // Reached only when nothing is registered under this GUID. Revit does not allow a second
        // definition under a GUID that is already in use, which is why the lookup has to come
        // before the builder.
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid(guid));
        // Public read and write access lets entities of this schema be read and written by any
        // add-in, not only this one. Every accessor in this class sets the same two levels.
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName(schemaName);
        // Only the newer schema of each pair gets a field. The older one stays empty, so on an
        // element its presence alone is what carries meaning, and asking it for Value would fail
        // because no such field exists.
        if (useNewSchema)
            schemaBuilder.AddSimpleField("Value", typeof(bool));
        // Finish checks the definition and registers it in memory, so later Lookup calls, here and
        // in the element-aware accessors, find it instead of building again.
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a schema with one string field named JSON. When the schema exists, Lookup
    /// runs twice, once to test and once to return it. Both calls and the SchemaBuilder constructor
    /// must use an identical GUID, as in every accessor of this pattern; otherwise the method would
    /// test one schema and build or return another.
    /// </summary>
    [Obsolete("GarbeRenGlobalSchema is deprecated, please use SchemaProvider.GarbeRenGlobalSchema instead.")]
    public static Schema GarbeRenGlobalSchema()
    {
        // Schema.Lookup returns null when no schema with this GUID has been registered yet in the
        // session. That null is the only path to the builder below; a non-null result skips
        // building entirely.
        if (Schema.Lookup(new Guid("{53C23AAF-2D1A-45AC-A940-28F49568A48D}")) != null)
        {
            return Schema.Lookup(new Guid("{53C23AAF-2D1A-45AC-A940-28F49568A48D}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{53C23AAF-2D1A-45AC-A940-28F49568A48D}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("GarbeRenGlobal");
        // The schema holds a single string. Whatever is serialised into it is decided by callers;
        // the definition only fixes the field name and the .NET type that Entity reads and writes
        // must use.
        schemaBuilder.AddSimpleField("JSON", typeof(string));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a schema with one string field, Value. It follows the same
    /// lookup-then-build steps as GarbeRenGlobalSchema and differs only in GUID, name and field.
    /// </summary>
    [Obsolete("GarbeRenProjectFolderSchema is deprecated, please use SchemaProvider.GarbeRenProjectFolderSchema instead.")]
    public static Schema GarbeRenProjectFolderSchema()
    {
        if (Schema.Lookup(new Guid("{f4bf937a-a44f-4668-8d4d-12217a48cb4b}")) != null)
        {
            return Schema.Lookup(new Guid("{f4bf937a-a44f-4668-8d4d-12217a48cb4b}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{f4bf937a-a44f-4668-8d4d-12217a48cb4b}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("GarbeRenProjectFolder");
        schemaBuilder.AddSimpleField("Value", typeof(string));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates the per-group schema with a long GroupID, a string GroupName and a bool
    /// IsOriginal. Its GUID is the subschema of the Groups array built by
    /// GarbeRenSolveInPlaceGroupsSchema_NewFromRevit2024, so the two methods must keep the same
    /// GUID text.
    /// </summary>
    [Obsolete("GarbeRenSolveInPlaceGroupSchema_NewFromRevit2024 is deprecated, please use SchemaProvider.GarbeRenSolveInPlaceGroupSchema instead.")]
    public static Schema GarbeRenSolveInPlaceGroupSchema_NewFromRevit2024()
    {
        if (Schema.Lookup(new Guid("{851963E9-E73A-45E1-B5E8-1C2C5DD85F71}")) != null)
        {
            return Schema.Lookup(new Guid("{851963E9-E73A-45E1-B5E8-1C2C5DD85F71}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{851963E9-E73A-45E1-B5E8-1C2C5DD85F71}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("GarbeRenSolveInPlaceGroup");
        // GroupID is long here and int in GarbeRenSolveInPlaceGroupSchema. Entity reads and writes
        // must use the exact .NET type of the field, so code handling this schema has to ask for
        // long, and code handling the other one for int.
        schemaBuilder.AddSimpleField("GroupID", typeof(long));
        schemaBuilder.AddSimpleField("GroupName", typeof(string));
        schemaBuilder.AddSimpleField("IsOriginal", typeof(bool));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a container whose only field, Groups, is an array of entities. Entities
    /// placed in that array must be built from the long-id group schema whose GUID is set below,
    /// not from the int-id schema that shares its name.
    /// </summary>
    [Obsolete("GarbeRenSolveInPlaceGroupsSchema_NewFromRevit2024 is deprecated, please use SchemaProvider.GarbeRenSolveInPlaceGroupsSchema instead.")]
    public static Schema GarbeRenSolveInPlaceGroupsSchema_NewFromRevit2024()
    {
        if (Schema.Lookup(new Guid("{B58BF7EA-2241-427B-A180-A487A97B242B}")) != null)
        {
            return Schema.Lookup(new Guid("{B58BF7EA-2241-427B-A180-A487A97B242B}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{B58BF7EA-2241-427B-A180-A487A97B242B}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("GarbeRenSolveInPlaceGroups");
        // An Entity field, whether simple or array, needs SetSubSchemaGUID before Finish. The GUID
        // given names the schema that every nested entity in the field must belong to.
        FieldBuilder fieldBuilder = schemaBuilder.AddArrayField("Groups", typeof(Entity));
        fieldBuilder.SetSubSchemaGUID(new Guid("{851963E9-E73A-45E1-B5E8-1C2C5DD85F71}"));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates the group schema with an int GroupID. Its name and other fields match the
    /// long-id group schema, but its GUID differs, so Revit treats them as separate schemas.
    /// GetEntity with one of them finds nothing on an element that only holds data written with the
    /// other.
    /// </summary>
    [Obsolete]
    public static Schema GarbeRenSolveInPlaceGroupSchema()
    {
        if (Schema.Lookup(new Guid("{e8110349-96ec-4d57-8ca1-353878f43695}")) != null)
        {
            return Schema.Lookup(new Guid("{e8110349-96ec-4d57-8ca1-353878f43695}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{e8110349-96ec-4d57-8ca1-353878f43695}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("GarbeRenSolveInPlaceGroup");
        schemaBuilder.AddSimpleField("GroupID", typeof(int));
        schemaBuilder.AddSimpleField("GroupName", typeof(string));
        schemaBuilder.AddSimpleField("IsOriginal", typeof(bool));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates the container whose Groups array holds entities of the int-id group
    /// schema built by GarbeRenSolveInPlaceGroupSchema.
    /// </summary>
    [Obsolete("GarbeRenSolveInPlaceGroupsSchema is deprecated, please use SchemaProvider.GarbeRenSolveInPlaceGroupsSchema_Old instead.")]
    public static Schema GarbeRenSolveInPlaceGroupsSchema()
    {
        if (Schema.Lookup(new Guid("{c4e1a8de-76ac-46a2-a7b0-35deb399a135}")) != null)
        {
            return Schema.Lookup(new Guid("{c4e1a8de-76ac-46a2-a7b0-35deb399a135}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{c4e1a8de-76ac-46a2-a7b0-35deb399a135}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("GarbeRenSolveInPlaceGroups");
        FieldBuilder fieldBuilder = schemaBuilder.AddArrayField("Groups", typeof(Entity));
        // Points at the int-id group layout. This container and the long-id one are not
        // interchangeable, even though both are named GarbeRenSolveInPlaceGroups.
        fieldBuilder.SetSubSchemaGUID(new Guid("{e8110349-96ec-4d57-8ca1-353878f43695}"));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a schema with one bool field, ThreeD. The registered name differs from
    /// the method name; Revit identifies schemas by GUID, so the name passed to SetSchemaName is
    /// only descriptive.
    /// </summary>
    [Obsolete("OptionsBarSolveInPlaceSchema is deprecated, please use SchemaProvider.OptionsBarSolveInPlaceSchema instead.")]
    public static Schema OptionsBarSolveInPlaceSchema()
    {
        if (Schema.Lookup(new Guid("{00bdba6f-5277-4dbd-adf1-10a1ce369cbb}")) != null)
        {
            return Schema.Lookup(new Guid("{00bdba6f-5277-4dbd-adf1-10a1ce369cbb}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{00bdba6f-5277-4dbd-adf1-10a1ce369cbb}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("OptionsBarSolveInPlace3d");
        schemaBuilder.AddSimpleField("ThreeD", typeof(bool));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a schema with a single bool field, Value, following the same
    /// lookup-then-build steps as the accessors above.
    /// </summary>
    [Obsolete("PurgeAfterSolveSchema is deprecated, please use SchemaProvider.PurgeAfterSolveSchema instead.")]
    public static Schema PurgeAfterSolveSchema()
    {
        if (Schema.Lookup(new Guid("{648c99d1-7d0c-46ff-b75c-bb830c3e2453}")) != null)
        {
            return Schema.Lookup(new Guid("{648c99d1-7d0c-46ff-b75c-bb830c3e2453}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{648c99d1-7d0c-46ff-b75c-bb830c3e2453}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("PurgeAfterSolveSchema");
        schemaBuilder.AddSimpleField("Value", typeof(bool));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Chooses between the older and newer LotViewSheetSet schemas for an element. The older schema
    /// is fetched or created on every call. If an element is given and already carries a valid
    /// entity of it, that older schema is returned, so existing data is read under the layout it
    /// was written with; otherwise the newer schema with its bool Value comes back. Example: no
    /// element gives the newer schema; an element holding only older data gives the older one; an
    /// element holding neither gives the newer one.
    /// </summary>
    [Obsolete("LotViewSheetSetSchema is deprecated, please use SchemaProvider.LotViewSheetSetSchema instead.")]
    public static Schema LotViewSheetSetSchema(Element element = null)
    {
        string oldGuid_LotViewSheetSet = "{130A1AB9-DCE6-41AB-953D-D1EC553C5E6A}";
        string newGuid_LotViewSheetSet = "{69076CCE-B02C-401B-9B4B-F292B3ED4572}";
        // Runs even when element is null, so the older schema gets registered as a side effect of
        // every call. GetEntity below needs this schema object to test the element against.
        Schema schema1 = GetSchema(oldGuid_LotViewSheetSet, "LotViewSheetSet", false);
        // GetEntity returns an entity whose IsValid is false when the element holds no data under
        // that schema, so this test separates elements written with the older layout from all
        // others. The null check short-circuits, so GetEntity is never called on a null element.
        if (element != null && element.GetEntity(schema1).IsValid())
        {
            return schema1;
        }

        // Reached for a null element and for any element without a valid older entity, including
        // one that already holds newer data. An element holding both layouts gets the older schema
        // from the branch above.
        return GetSchema(newGuid_LotViewSheetSet, "LotViewSheetSet", true);
    }

    /// <summary>
    /// Returns or creates a schema that pairs an ElementId field, ExportPDFSettings, with a string
    /// Rule. An ElementId field stores a reference to an element by its id, read and written as
    /// ElementId through Entity.
    /// </summary>
    [Obsolete("LotJobSheetSetSchema is deprecated, please use SchemaProvider.LotJobSheetSetSchema instead.")]
    public static Schema LotJobSheetSetSchema()
    {
        if (Schema.Lookup(new Guid("{70E66B6C-05D9-4580-B755-D44ED1B32A9E}")) != null)
        {
            return Schema.Lookup(new Guid("{70E66B6C-05D9-4580-B755-D44ED1B32A9E}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{70E66B6C-05D9-4580-B755-D44ED1B32A9E}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("LotJobSheetSet");
        schemaBuilder.AddSimpleField("ExportPDFSettings", typeof(ElementId));
        schemaBuilder.AddSimpleField("Rule", typeof(string));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a schema with one ElementId field, Value, built with the same
    /// lookup-then-build steps.
    /// </summary>
    [Obsolete("LotJobExportPDFSettingSchema is deprecated, please use SchemaProvider.LotJobExportPDFSettingSchema instead.")]
    public static Schema LotJobExportPDFSettingSchema()
    {
        if (Schema.Lookup(new Guid("{CA62C8AE-0E7B-47D7-9C29-8959891A3EBF}")) != null)
        {
            return Schema.Lookup(new Guid("{CA62C8AE-0E7B-47D7-9C29-8959891A3EBF}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{CA62C8AE-0E7B-47D7-9C29-8959891A3EBF}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("LotJobExportPDFSettings");
        schemaBuilder.AddSimpleField("Value", typeof(ElementId));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a schema with two ElementId fields, ViewSheetSet and ExportPDFSettings.
    /// Each entity of it can hold both references at once.
    /// </summary>
    [Obsolete("QcPdfExportSettingSchema is deprecated, please use SchemaProvider.QcPdfExportSettingSchema instead.")]
    public static Schema QcPdfExportSettingSchema()
    {
        if (Schema.Lookup(new Guid("{F8A3E2D1-7B4C-4E9F-A6D2-1C3B5E8F9A0D}")) != null)
        {
            return Schema.Lookup(new Guid("{F8A3E2D1-7B4C-4E9F-A6D2-1C3B5E8F9A0D}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{F8A3E2D1-7B4C-4E9F-A6D2-1C3B5E8F9A0D}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("QcPdfExportSetting");
        schemaBuilder.AddSimpleField("ViewSheetSet", typeof(ElementId));
        schemaBuilder.AddSimpleField("ExportPDFSettings", typeof(ElementId));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a schema with a single ElementId field named Value.
    /// </summary>
    [Obsolete("PrimarySolveViewSchema is deprecated, please use SchemaProvider.PrimarySolveViewSchema instead.")]
    public static Schema PrimarySolveViewSchema()
    {
        if (Schema.Lookup(new Guid("{442F30AA-A523-4914-8764-1BD442852C3A}")) != null)
        {
            return Schema.Lookup(new Guid("{442F30AA-A523-4914-8764-1BD442852C3A}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{442F30AA-A523-4914-8764-1BD442852C3A}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("PrimarySolveView");
        schemaBuilder.AddSimpleField("Value", typeof(ElementId));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Makes the same older-or-newer choice as LotViewSheetSetSchema for the SolveView pair.
    /// Callers must check which schema came back before touching Value, because the older schema
    /// defines no fields and asking it for Value fails.
    /// </summary>
    [Obsolete("SolveViewSchema is deprecated, please use SchemaProvider.SolveViewSchema instead.")]
    public static Schema SolveViewSchema(Element element = null)
    {
        string oldGuid_SolveView = "{6CB8573E-800F-4F02-9A6D-28728EF52290}";
        string newGuid_SolveView = "{ED85C993-96AD-40A9-BEC4-A53EDD5AED2B}";
        // Fetched or registered first so that the element test has a schema object to use, whether
        // or not an element was passed.
        Schema schema1 = GetSchema(oldGuid_SolveView, "SolveView", false);
        if (element != null && element.GetEntity(schema1).IsValid())
        {
            return schema1;
        }

        // The newer schema is the default answer; with no element to inspect, a caller always gets
        // the layout that has a Value field.
        return GetSchema(newGuid_SolveView, "SolveView", true);
    }

    /// <summary>
    /// Same older-or-newer choice for the ExportView pair. Passing null always yields the newer
    /// schema, so only callers that supply the element can find data stored under the older one.
    /// </summary>
    [Obsolete("ExportViewSchema is deprecated, please use SchemaProvider.ExportViewSchema instead.")]
    public static Schema ExportViewSchema(Element element = null)
    {
        string oldGuid_ExportView = "{5B3FD02B-09FE-46FF-8B1E-703CD3CC69D0}";
        string newGuid_ExportView = "{D6781A0D-F0A2-4A56-9076-31A620E7F1EF}";
        Schema schema1 = GetSchema(oldGuid_ExportView, "ExportView", false);
        if (element != null && element.GetEntity(schema1).IsValid())
        {
            return schema1;
        }

        return GetSchema(newGuid_ExportView, "ExportView", true);
    }

    /// <summary>
    /// Same older-or-newer choice for the ExportFBXView pair. The older GUID is written in
    /// lowercase, exactly as in its GetListSchemaUpgrade row, which is what lets GetSchema's string
    /// check pass.
    /// </summary>
    [Obsolete("ExportFBXViewSchema is deprecated, please use SchemaProvider.ExportFBXViewSchema instead.")]
    public static Schema ExportFBXViewSchema(Element element = null)
    {
        string oldGuid_ExportFBXView = "{25fbf45e-ff1b-45b5-8fe4-0bdc1a2de646}";
        string newGuid_ExportFBXView = "{FB576E1D-6263-4D9A-BBEE-245F386968AE}";
        Schema schema1 = GetSchema(oldGuid_ExportFBXView, "ExportFBXView", false);
        if (element != null && element.GetEntity(schema1).IsValid())
        {
            return schema1;
        }

        return GetSchema(newGuid_ExportFBXView, "ExportFBXView", true);
    }

    /// <summary>
    /// Same older-or-newer choice for the ExportIFCView pair; both GUIDs match the ExportIFCView
    /// row of GetListSchemaUpgrade.
    /// </summary>
    [Obsolete("ExportIFCViewSchema is deprecated, please use SchemaProvider.ExportIFCViewSchema instead.")]
    public static Schema ExportIFCViewSchema(Element element = null)
    {
        string oldGuid_ExportIFCView = "{4A553AEC-D9F2-4130-A2B8-547E9AD609DE}";
        string newGuid_ExportIFCView = "{80BC6C5E-C588-4BFC-BA9E-91527542570C}";
        Schema schema1 = GetSchema(oldGuid_ExportIFCView, "ExportIFCView", false);
        if (element != null && element.GetEntity(schema1).IsValid())
        {
            return schema1;
        }

        return GetSchema(newGuid_ExportIFCView, "ExportIFCView", true);
    }

    /// <summary>
    /// Returns or creates the MasterSetView schema with a long SourceViewId. It shares its name
    /// with MasterSetViewSchema, which stores an int, but the GUIDs differ, so data written under
    /// one schema is not visible through the other.
    /// </summary>
    [Obsolete("MasterSetViewSchema_NewFromRevit2024 is deprecated, please use SchemaProvider.MasterSetViewSchema instead.")]
    public static Schema MasterSetViewSchema_NewFromRevit2024()
    {
        if (Schema.Lookup(new Guid("{F6300B3D-A88A-46B4-8F7D-C6C903CF118E}")) != null)
        {
            return Schema.Lookup(new Guid("{F6300B3D-A88A-46B4-8F7D-C6C903CF118E}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{F6300B3D-A88A-46B4-8F7D-C6C903CF118E}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("MasterSetView");
        schemaBuilder.AddSimpleField("SourceViewId", typeof(long));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates the MasterSetView schema whose SourceViewId is an int. Reads and writes
    /// on it must use int, while its long-id namesake needs long.
    /// </summary>
    [Obsolete("MasterSetViewSchema is deprecated, please use SchemaProvider.MasterSetViewSchema_Old instead.")]
    public static Schema MasterSetViewSchema()
    {
        if (Schema.Lookup(new Guid("{01A6282A-C29F-4F52-930C-3DF2A7909BFA}")) != null)
        {
            return Schema.Lookup(new Guid("{01A6282A-C29F-4F52-930C-3DF2A7909BFA}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{01A6282A-C29F-4F52-930C-3DF2A7909BFA}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("MasterSetView");
        schemaBuilder.AddSimpleField("SourceViewId", typeof(int));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a schema with two string fields, OptionSetCode and SourceViewName.
    /// </summary>
    [Obsolete("MasterSetDataSchema is deprecated, please use SchemaProvider.MasterSetDataSchema instead.")]
    public static Schema MasterSetDataSchema()
    {
        if (Schema.Lookup(new Guid("{DC30A706-3674-47BF-9CAB-FF02FD6B7B01}")) != null)
        {
            return Schema.Lookup(new Guid("{DC30A706-3674-47BF-9CAB-FF02FD6B7B01}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{DC30A706-3674-47BF-9CAB-FF02FD6B7B01}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("MasterSetData");
        schemaBuilder.AddSimpleField("OptionSetCode", typeof(string));
        schemaBuilder.AddSimpleField("SourceViewName", typeof(string));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a mapping container whose ViewMaps array holds entities of the schema
    /// built by MasterSetViewMapSchema_NewFromRevit2024, the map layout with a long
    /// TargetParameterId.
    /// </summary>
    [Obsolete("MasterSetViewMappingSchema_NewFromRevit2024 is deprecated, please use SchemaProvider.MasterSetViewMappingSchema instead.")]
    public static Schema MasterSetViewMappingSchema_NewFromRevit2024()
    {
        if (Schema.Lookup(new Guid("{9A2CE38E-3F6A-4081-ADF7-53E782D3E2C9}")) != null)
        {
            return Schema.Lookup(new Guid("{9A2CE38E-3F6A-4081-ADF7-53E782D3E2C9}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{9A2CE38E-3F6A-4081-ADF7-53E782D3E2C9}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("MasterSetViewMapping");
        FieldBuilder fieldBuilder = schemaBuilder.AddArrayField("ViewMaps", typeof(Entity));
        // This GUID must stay equal to the one that MasterSetViewMapSchema_NewFromRevit2024
        // builds. If the two drift apart, the array would expect entities of a schema that nothing
        // here creates.
        fieldBuilder.SetSubSchemaGUID(new Guid("{60854FD4-A09B-4B5F-8F31-D7F362E3FEC4}"));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates the map entry schema with two int fields, SourceValueType and
    /// SourceViewType, a string SourceValue and a long TargetParameterId.
    /// </summary>
    [Obsolete("MasterSetViewMapSchema_NewFromRevit2024 is deprecated, please use SchemaProvider.MasterSetViewMapSchema instead.")]
    public static Schema MasterSetViewMapSchema_NewFromRevit2024()
    {
        if (Schema.Lookup(new Guid("{60854FD4-A09B-4B5F-8F31-D7F362E3FEC4}")) != null)
        {
            return Schema.Lookup(new Guid("{60854FD4-A09B-4B5F-8F31-D7F362E3FEC4}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{60854FD4-A09B-4B5F-8F31-D7F362E3FEC4}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("MasterSetViewMap");
        schemaBuilder.AddSimpleField("SourceValueType", typeof(int));
        schemaBuilder.AddSimpleField("SourceViewType", typeof(int));
        schemaBuilder.AddSimpleField("SourceValue", typeof(string));
        schemaBuilder.AddSimpleField("TargetParameterId", typeof(long));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates the mapping container whose ViewMaps array holds entries of the int-id
    /// map schema built by MasterSetViewMapSchema. It has the same name as the newer mapping
    /// container but a different GUID.
    /// </summary>
    [Obsolete("MasterSetViewMappingSchema is deprecated, please use SchemaProvider.MasterSetViewMappingSchema_Old instead.")]
    public static Schema MasterSetViewMappingSchema()
    {
        if (Schema.Lookup(new Guid("{7F1B82CF-016A-4DF0-A5DF-D3F1FC23E6C9}")) != null)
        {
            return Schema.Lookup(new Guid("{7F1B82CF-016A-4DF0-A5DF-D3F1FC23E6C9}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{7F1B82CF-016A-4DF0-A5DF-D3F1FC23E6C9}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("MasterSetViewMapping");
        FieldBuilder fieldBuilder = schemaBuilder.AddArrayField("ViewMaps", typeof(Entity));
        fieldBuilder.SetSubSchemaGUID(new Guid("{724DCC5F-1832-4C76-A6C5-3EA0D83D5C23}"));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates the map entry schema whose TargetParameterId is an int. Its only
    /// difference from its newer namesake is the type of that one field, yet the two are separate
    /// schemas with separate GUIDs.
    /// </summary>
    [Obsolete("MasterSetViewMapSchema is deprecated, please use SchemaProvider.MasterSetViewMapSchema_Old instead.")]
    public static Schema MasterSetViewMapSchema()
    {
        if (Schema.Lookup(new Guid("{724DCC5F-1832-4C76-A6C5-3EA0D83D5C23}")) != null)
        {
            return Schema.Lookup(new Guid("{724DCC5F-1832-4C76-A6C5-3EA0D83D5C23}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{724DCC5F-1832-4C76-A6C5-3EA0D83D5C23}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("MasterSetViewMap");
        schemaBuilder.AddSimpleField("SourceValueType", typeof(int));
        schemaBuilder.AddSimpleField("SourceViewType", typeof(int));
        schemaBuilder.AddSimpleField("SourceValue", typeof(string));
        schemaBuilder.AddSimpleField("TargetParameterId", typeof(int));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a schema with one array of strings, OptionSets. An array of a simple type
    /// needs no subschema, and Entity reads it back as an IList of string.
    /// </summary>
    [Obsolete("ExportViewOptionSetsSchema is deprecated, please use SchemaProvider.ExportViewOptionSetsSchema instead.")]
    public static Schema ExportViewOptionSetsSchema()
    {
        if (Schema.Lookup(new Guid("{F70D271B-813C-4F4F-B5EC-E2F5C1F70081}")) != null)
        {
            return Schema.Lookup(new Guid("{F70D271B-813C-4F4F-B5EC-E2F5C1F70081}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{F70D271B-813C-4F4F-B5EC-E2F5C1F70081}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("ExportViewOptionSets");
        schemaBuilder.AddArrayField("OptionSets", typeof(string));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a schema with one array of strings, Options, built the same way as
    /// ExportViewOptionSetsSchema.
    /// </summary>
    [Obsolete("SolvedProjectOptionsSchema is deprecated, please use SchemaProvider.SolvedProjectOptionsSchema instead.")]
    public static Schema SolvedProjectOptionsSchema()
    {
        if (Schema.Lookup(new Guid("{2E5BF473-6DCD-4C70-8E32-FD76C6BA36A2}")) != null)
        {
            return Schema.Lookup(new Guid("{2E5BF473-6DCD-4C70-8E32-FD76C6BA36A2}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{2E5BF473-6DCD-4C70-8E32-FD76C6BA36A2}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("SolvedProjectOptions");
        schemaBuilder.AddArrayField("Options", typeof(string));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a schema with one ElementId field, Value.
    /// </summary>
    [Obsolete("ExportDWGSettingsSchema is deprecated, please use SchemaProvider.ExportDWGSettingsSchema instead.")]
    public static Schema ExportDWGSettingsSchema()
    {
        if (Schema.Lookup(new Guid("{C1E96F47-02A9-41D2-A781-5C39442B6883}")) != null)
        {
            return Schema.Lookup(new Guid("{C1E96F47-02A9-41D2-A781-5C39442B6883}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{C1E96F47-02A9-41D2-A781-5C39442B6883}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("ExportDWGSettings");
        schemaBuilder.AddSimpleField("Value", typeof(ElementId));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a schema with one ElementId field, Value; only the GUID and name separate
    /// it from the neighbouring ElementId accessors.
    /// </summary>
    [Obsolete("OptionSetViewTemplateSchema is deprecated, please use SchemaProvider.OptionSetViewTemplateSchema instead.")]
    public static Schema OptionSetViewTemplateSchema()
    {
        if (Schema.Lookup(new Guid("{C3803BA2-6BFA-46BE-847B-834295A5D79A}")) != null)
        {
            return Schema.Lookup(new Guid("{C3803BA2-6BFA-46BE-847B-834295A5D79A}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{C3803BA2-6BFA-46BE-847B-834295A5D79A}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("OptionSetViewTemplate");
        schemaBuilder.AddSimpleField("Value", typeof(ElementId));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a schema with one ElementId field, Value, under its own GUID.
    /// </summary>
    [Obsolete("OptionSetScopeBoxSchema is deprecated, please use SchemaProvider.OptionSetScopeBoxSchema instead.")]
    public static Schema OptionSetScopeBoxSchema()
    {
        if (Schema.Lookup(new Guid("{8FB49268-E12C-4C85-AC7E-892E6D85D6DA}")) != null)
        {
            return Schema.Lookup(new Guid("{8FB49268-E12C-4C85-AC7E-892E6D85D6DA}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{8FB49268-E12C-4C85-AC7E-892E6D85D6DA}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("OptionSetScopeBox");
        schemaBuilder.AddSimpleField("Value", typeof(ElementId));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a schema with one ElementId field, Value.
    /// </summary>
    [Obsolete("OptionLabelTextTypeSchema is deprecated, please use SchemaProvider.OptionLabelTextTypeSchema instead.")]
    public static Schema OptionLabelTextTypeSchema()
    {
        if (Schema.Lookup(new Guid("{30BBDD3D-CA9C-45DA-B382-491F187EC3BF}")) != null)
        {
            return Schema.Lookup(new Guid("{30BBDD3D-CA9C-45DA-B382-491F187EC3BF}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{30BBDD3D-CA9C-45DA-B382-491F187EC3BF}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("OptionLabelTextType");
        schemaBuilder.AddSimpleField("Value", typeof(ElementId));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a schema with one ElementId field, Value. The registered name is the
    /// literal passed to SetSchemaName, which does not match the method name letter for letter.
    /// </summary>
    [Obsolete("OptionLabelLineStyleSchema is deprecated, please use SchemaProvider.OptionLabelLineStyleSchema instead.")]
    public static Schema OptionLabelLineStyleSchema()
    {
        if (Schema.Lookup(new Guid("{2D4A784F-4FA4-40A6-88BE-B6C3E97760B5}")) != null)
        {
            return Schema.Lookup(new Guid("{2D4A784F-4FA4-40A6-88BE-B6C3E97760B5}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{2D4A784F-4FA4-40A6-88BE-B6C3E97760B5}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("OptionLabelLineStlye");
        schemaBuilder.AddSimpleField("Value", typeof(ElementId));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a schema with one ElementId field, Value. Like the accessor above, its
    /// registered name is taken from its literal rather than from the method name.
    /// </summary>
    [Obsolete("IntAutoDimReferenceLineStyleSchema is deprecated, please use SchemaProvider.IntAutoDimReferenceLineStyleSchema instead.")]
    public static Schema IntAutoDimReferenceLineStyleSchema()
    {
        if (Schema.Lookup(new Guid("{72C548DF-2DDD-4E59-9235-AB056CCE4EF4}")) != null)
        {
            return Schema.Lookup(new Guid("{72C548DF-2DDD-4E59-9235-AB056CCE4EF4}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{72C548DF-2DDD-4E59-9235-AB056CCE4EF4}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("IntAutoDimReferenceLineStlye");
        schemaBuilder.AddSimpleField("Value", typeof(ElementId));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a schema with one ElementId field, Value, under its own GUID.
    /// </summary>
    [Obsolete("IntAutoDimOffsetLineStyleSchema is deprecated, please use SchemaProvider.IntAutoDimOffsetLineStyleSchema instead.")]
    public static Schema IntAutoDimOffsetLineStyleSchema()
    {
        if (Schema.Lookup(new Guid("{3bcdaaee-24f5-4e20-a04d-aaaeb4612ba8}")) != null)
        {
            return Schema.Lookup(new Guid("{3bcdaaee-24f5-4e20-a04d-aaaeb4612ba8}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{3bcdaaee-24f5-4e20-a04d-aaaeb4612ba8}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("IntAutoDimOffsetLineStlye");
        schemaBuilder.AddSimpleField("Value", typeof(ElementId));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a schema with one int field, Value. Entity reads and writes on it must
    /// use int.
    /// </summary>
    [Obsolete("IntAutoDimWallModeSchema is deprecated, please use SchemaProvider.IntAutoDimWallModeSchema instead.")]
    public static Schema IntAutoDimWallModeSchema()
    {
        if (Schema.Lookup(new Guid("{a6037b17-fdb9-48ee-87a0-29f7cda55749}")) != null)
        {
            return Schema.Lookup(new Guid("{a6037b17-fdb9-48ee-87a0-29f7cda55749}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{a6037b17-fdb9-48ee-87a0-29f7cda55749}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("IntAutoDimWallMode");
        schemaBuilder.AddSimpleField("Value", typeof(int));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a schema with one string field, Value. It is the first of six accessors
    /// that differ only in GUID and name, each holding a single string Value.
    /// </summary>
    [Obsolete("IntAutoDimHideDimensionsSchema is deprecated, please use SchemaProvider.IntAutoDimHideDimensionsSchema instead.")]
    public static Schema IntAutoDimHideDimensionsSchema()
    {
        if (Schema.Lookup(new Guid("{c8ea65f5-2b1d-4c6b-8fe0-df747abe8f41}")) != null)
        {
            return Schema.Lookup(new Guid("{c8ea65f5-2b1d-4c6b-8fe0-df747abe8f41}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{c8ea65f5-2b1d-4c6b-8fe0-df747abe8f41}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("IntAutoDimHideDimensions");
        schemaBuilder.AddSimpleField("Value", typeof(string));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a schema with one string field, Value.
    /// </summary>
    [Obsolete("ExtOpgAutoDimHideDimensionsSchema is deprecated, please use SchemaProvider.ExtOpgAutoDimHideDimensionsSchema instead.")]
    public static Schema ExtOpgAutoDimHideDimensionsSchema()
    {
        if (Schema.Lookup(new Guid("{71839b0d-6c72-4283-b220-f3eb28c238f5}")) != null)
        {
            return Schema.Lookup(new Guid("{71839b0d-6c72-4283-b220-f3eb28c238f5}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{71839b0d-6c72-4283-b220-f3eb28c238f5}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("ExtOpgAutoDimHideDimensions");
        schemaBuilder.AddSimpleField("Value", typeof(string));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a schema with one string field, Value.
    /// </summary>
    [Obsolete("ExtWallAutoDimHideDimensionsSchema is deprecated, please use SchemaProvider.ExtWallAutoDimHideDimensionsSchema instead.")]
    public static Schema ExtWallAutoDimHideDimensionsSchema()
    {
        if (Schema.Lookup(new Guid("{e1dd215a-3cf5-4a80-97de-dbdaf7330156}")) != null)
        {
            return Schema.Lookup(new Guid("{e1dd215a-3cf5-4a80-97de-dbdaf7330156}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{e1dd215a-3cf5-4a80-97de-dbdaf7330156}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("ExtWallAutoDimHideDimensions");
        schemaBuilder.AddSimpleField("Value", typeof(string));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a schema with one string field, Value.
    /// </summary>
    [Obsolete("IntAutoDimRelocateDimensionsSchema is deprecated, please use SchemaProvider.IntAutoDimRelocateDimensionsSchema instead.")]
    public static Schema IntAutoDimRelocateDimensionsSchema()
    {
        if (Schema.Lookup(new Guid("{17d3ab2a-60b1-460e-8091-47b60d49691c}")) != null)
        {
            return Schema.Lookup(new Guid("{17d3ab2a-60b1-460e-8091-47b60d49691c}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{17d3ab2a-60b1-460e-8091-47b60d49691c}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("IntAutoDimRelocateDimensions");
        schemaBuilder.AddSimpleField("Value", typeof(string));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a schema with one string field, Value.
    /// </summary>
    [Obsolete("ExtOpgAutoDimRelocateDimensionsSchema is deprecated, please use SchemaProvider.ExtOpgAutoDimRelocateDimensionsSchema instead.")]
    public static Schema ExtOpgAutoDimRelocateDimensionsSchema()
    {
        if (Schema.Lookup(new Guid("{e76c641b-3653-467c-96c7-dfddd1121494}")) != null)
        {
            return Schema.Lookup(new Guid("{e76c641b-3653-467c-96c7-dfddd1121494}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{e76c641b-3653-467c-96c7-dfddd1121494}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("ExtOpgAutoDimRelocateDimensions");
        schemaBuilder.AddSimpleField("Value", typeof(string));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a schema with one string field, Value; it is the last of the six
    /// single-string accessors.
    /// </summary>
    [Obsolete("ExtWallAutoDimRelocateDimensionsSchema is deprecated, please use SchemaProvider.ExtWallAutoDimRelocateDimensionsSchema instead.")]
    public static Schema ExtWallAutoDimRelocateDimensionsSchema()
    {
        if (Schema.Lookup(new Guid("{4e07a141-47a0-4c49-958b-0c1bcf0d0f7a}")) != null)
        {
            return Schema.Lookup(new Guid("{4e07a141-47a0-4c49-958b-0c1bcf0d0f7a}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{4e07a141-47a0-4c49-958b-0c1bcf0d0f7a}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("ExtWallAutoDimRelocateDimensions");
        schemaBuilder.AddSimpleField("Value", typeof(string));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a container with a bool, IgnoreProjectWallTypeOverrides, and an array,
    /// WallTypeOverrides, whose entities belong to the schema built by
    /// IntAutoDimWallTypeOverrideSchema.
    /// </summary>
    [Obsolete("IntAutoDimWallTypeOverridesSchema is deprecated, please use SchemaProvider.IntAutoDimWallTypeOverridesSchema instead.")]
    public static Schema IntAutoDimWallTypeOverridesSchema()
    {
        if (Schema.Lookup(new Guid("{c2271e4c-3aea-4a94-9988-853dda50723b}")) != null)
        {
            return Schema.Lookup(new Guid("{c2271e4c-3aea-4a94-9988-853dda50723b}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{c2271e4c-3aea-4a94-9988-853dda50723b}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("IntAutoDimWallTypeOverrides");
        schemaBuilder.AddSimpleField("IgnoreProjectWallTypeOverrides", typeof(bool));
        FieldBuilder fieldBuilder = schemaBuilder.AddArrayField("WallTypeOverrides", typeof(Entity));
        // This GUID must stay equal to the one IntAutoDimWallTypeOverrideSchema builds, or the
        // array would point at a schema that nothing here creates.
        fieldBuilder.SetSubSchemaGUID(new Guid("{2f86826d-d3d1-4bdf-b138-7f402918bcce}"));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates one override entry: a wall type as an ElementId, WallTypeId, paired with
    /// an int Value.
    /// </summary>
    [Obsolete("IntAutoDimWallTypeOverrideSchema is deprecated, please use SchemaProvider.IntAutoDimWallTypeOverrideSchema instead.")]
    public static Schema IntAutoDimWallTypeOverrideSchema()
    {
        if (Schema.Lookup(new Guid("{2f86826d-d3d1-4bdf-b138-7f402918bcce}")) != null)
        {
            return Schema.Lookup(new Guid("{2f86826d-d3d1-4bdf-b138-7f402918bcce}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{2f86826d-d3d1-4bdf-b138-7f402918bcce}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("IntAutoDimWallTypeOverride");
        schemaBuilder.AddSimpleField("WallTypeId", typeof(ElementId));
        schemaBuilder.AddSimpleField("Value", typeof(int));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a container whose WallInstanceOverrides array holds entities of the
    /// schema built by IntAutoDimWallInstanceOverrideSchema.
    /// </summary>
    [Obsolete("IntAutoDimWallInstanceOverridesSchema is deprecated, please use SchemaProvider.IntAutoDimWallInstanceOverridesSchema instead.")]
    public static Schema IntAutoDimWallInstanceOverridesSchema()
    {
        if (Schema.Lookup(new Guid("{65584f2c-c57c-4e43-89ac-baa18f981baf}")) != null)
        {
            return Schema.Lookup(new Guid("{65584f2c-c57c-4e43-89ac-baa18f981baf}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{65584f2c-c57c-4e43-89ac-baa18f981baf}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("IntAutoDimWallInstanceOverrides");
        FieldBuilder fieldBuilder = schemaBuilder.AddArrayField("WallInstanceOverrides", typeof(Entity));
        fieldBuilder.SetSubSchemaGUID(new Guid("{5a76dd5e-9668-4388-b742-5ae18e9dd5e0}"));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates one instance override entry: a view as an ElementId, ViewId, paired with
    /// an int Value.
    /// </summary>
    [Obsolete("IntAutoDimWallInstanceOverrideSchema is deprecated, please use SchemaProvider.IntAutoDimWallInstanceOverrideSchema instead.")]
    public static Schema IntAutoDimWallInstanceOverrideSchema()
    {
        if (Schema.Lookup(new Guid("{5a76dd5e-9668-4388-b742-5ae18e9dd5e0}")) != null)
        {
            return Schema.Lookup(new Guid("{5a76dd5e-9668-4388-b742-5ae18e9dd5e0}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{5a76dd5e-9668-4388-b742-5ae18e9dd5e0}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("IntAutoDimWallInstanceOverride");
        schemaBuilder.AddSimpleField("ViewId", typeof(ElementId));
        schemaBuilder.AddSimpleField("Value", typeof(int));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a schema with one ElementId field, Value.
    /// </summary>
    [Obsolete("AutoDimWallTypeSchema is deprecated, please use SchemaProvider.AutoDimWallTypeSchema instead.")]
    public static Schema AutoDimWallTypeSchema()
    {
        if (Schema.Lookup(new Guid("{F6BB0693-228B-4144-9DCA-F1A0E4663BA7}")) != null)
        {
            return Schema.Lookup(new Guid("{F6BB0693-228B-4144-9DCA-F1A0E4663BA7}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{F6BB0693-228B-4144-9DCA-F1A0E4663BA7}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("AutoDimWallType");
        schemaBuilder.AddSimpleField("Value", typeof(ElementId));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a schema named AutoDimOpeningType with one ElementId field, Value.
    /// </summary>
    [Obsolete("AutoDimWallInstanceSchema is deprecated, please use SchemaProvider.AutoDimWallInstanceSchema instead.")]
    public static Schema AutoDimOpeningTypeSchema()
    {
        if (Schema.Lookup(new Guid("{A5B6BF81-2F74-4633-9CBA-FCCB4817CE4B}")) != null)
        {
            return Schema.Lookup(new Guid("{A5B6BF81-2F74-4633-9CBA-FCCB4817CE4B}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{A5B6BF81-2F74-4633-9CBA-FCCB4817CE4B}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("AutoDimOpeningType");
        schemaBuilder.AddSimpleField("Value", typeof(ElementId));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a schema with one ElementId field, Value.
    /// </summary>
    [Obsolete("AutoDimIntTypeSchema is deprecated, please use SchemaProvider.AutoDimIntTypeSchema instead.")]
    public static Schema AutoDimIntTypeSchema()
    {
        if (Schema.Lookup(new Guid("{69cc6417-baf6-4687-a4e2-bb5786322887}")) != null)
        {
            return Schema.Lookup(new Guid("{69cc6417-baf6-4687-a4e2-bb5786322887}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{69cc6417-baf6-4687-a4e2-bb5786322887}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("AutoDimIntType");
        schemaBuilder.AddSimpleField("Value", typeof(ElementId));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a schema of eight double fields: four offsets and four spacings. A
    /// floating-point field must have a spec before Finish accepts it, so each gets
    /// SpecTypeId.Length. Entity reads and writes on these fields then take a unit and convert to
    /// and from Revit's internal length unit, feet. Example: setting 304.8 with millimetres as the
    /// unit stores 1.0.
    /// </summary>
    [Obsolete("AutoDimSpacingSchema is deprecated, please use SchemaProvider.AutoDimSpacingSchema instead.")]
    public static Schema AutoDimSpacingSchema()
    {
        if (Schema.Lookup(new Guid("{CC4E23D5-AF00-4B1C-9B83-EC827C0FEE5B}")) != null)
        {
            return Schema.Lookup(new Guid("{CC4E23D5-AF00-4B1C-9B83-EC827C0FEE5B}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{CC4E23D5-AF00-4B1C-9B83-EC827C0FEE5B}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("AutoDimSpacing");
        FieldBuilder fieldBuilder;
        // fieldBuilder is reassigned before each SetSpec, so every spec applies to the field added
        // just before it. Moving a SetSpec below the next AddSimpleField would leave one field
        // without a spec.
        fieldBuilder = schemaBuilder.AddSimpleField("FrontOffset", typeof(double));
        fieldBuilder.SetSpec(SpecTypeId.Length);
        fieldBuilder = schemaBuilder.AddSimpleField("BackOffset", typeof(double));
        fieldBuilder.SetSpec(SpecTypeId.Length);
        fieldBuilder = schemaBuilder.AddSimpleField("LeftOffset", typeof(double));
        fieldBuilder.SetSpec(SpecTypeId.Length);
        fieldBuilder = schemaBuilder.AddSimpleField("RightOffset", typeof(double));
        fieldBuilder.SetSpec(SpecTypeId.Length);
        fieldBuilder = schemaBuilder.AddSimpleField("FrontSpacing", typeof(double));
        fieldBuilder.SetSpec(SpecTypeId.Length);
        fieldBuilder = schemaBuilder.AddSimpleField("BackSpacing", typeof(double));
        fieldBuilder.SetSpec(SpecTypeId.Length);
        fieldBuilder = schemaBuilder.AddSimpleField("LeftSpacing", typeof(double));
        fieldBuilder.SetSpec(SpecTypeId.Length);
        fieldBuilder = schemaBuilder.AddSimpleField("RightSpacing", typeof(double));
        fieldBuilder.SetSpec(SpecTypeId.Length);
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a schema with four bool flags, HideFront, HideBack, HideLeft and
    /// HideRight, and four string fields with the same names plus a Rule suffix. No field is a
    /// double, so none needs a spec.
    /// </summary>
    [Obsolete("ExtAutoDimHideOverallSchema is deprecated, please use SchemaProvider.ExtAutoDimHideOverallSchema instead.")]
    public static Schema ExtAutoDimHideOverallSchema()
    {
        if (Schema.Lookup(new Guid("{5dfe8351-a9dc-47b5-86f1-d022169ef214}")) != null)
        {
            return Schema.Lookup(new Guid("{5dfe8351-a9dc-47b5-86f1-d022169ef214}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{5dfe8351-a9dc-47b5-86f1-d022169ef214}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("ExtAutoDimHideOverall");
        FieldBuilder fieldBuilder;
        fieldBuilder = schemaBuilder.AddSimpleField("HideFront", typeof(bool));
        fieldBuilder = schemaBuilder.AddSimpleField("HideBack", typeof(bool));
        fieldBuilder = schemaBuilder.AddSimpleField("HideLeft", typeof(bool));
        fieldBuilder = schemaBuilder.AddSimpleField("HideRight", typeof(bool));
        fieldBuilder = schemaBuilder.AddSimpleField("HideFrontRule", typeof(string));
        fieldBuilder = schemaBuilder.AddSimpleField("HideBackRule", typeof(string));
        fieldBuilder = schemaBuilder.AddSimpleField("HideLeftRule", typeof(string));
        fieldBuilder = schemaBuilder.AddSimpleField("HideRightRule", typeof(string));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a container whose Conditions array holds entities of the schema built by
    /// ExtOpeningAutoDimConditionSchema.
    /// </summary>
    [Obsolete("ExtOpeningAutoDimSchema is deprecated, please use SchemaProvider.ExtOpeningAutoDimSchema instead.")]
    public static Schema ExtOpeningAutoDimSchema()
    {
        if (Schema.Lookup(new Guid("{0651B18A-F04A-41DF-8272-B616443C09ED}")) != null)
        {
            return Schema.Lookup(new Guid("{0651B18A-F04A-41DF-8272-B616443C09ED}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{0651B18A-F04A-41DF-8272-B616443C09ED}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("ExtOpeningAutoDim");
        FieldBuilder fieldBuilder = schemaBuilder.AddArrayField("Conditions", typeof(Entity));
        fieldBuilder.SetSubSchemaGUID(new Guid("{E58FF566-D3D9-4A8E-BE3C-59FFAE2F3EFA}"));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates one condition entry: a View ElementId, four bool side flags (IsFront,
    /// IsBack, IsLeft, IsRight), three bool flags DimLeft, DimRight and DimCenter, and a string
    /// Rule.
    /// </summary>
    [Obsolete("ExtOpeningAutoDimConditionSchema is deprecated, please use SchemaProvider.ExtOpeningAutoDimConditionSchema instead.")]
    public static Schema ExtOpeningAutoDimConditionSchema()
    {
        if (Schema.Lookup(new Guid("{E58FF566-D3D9-4A8E-BE3C-59FFAE2F3EFA}")) != null)
        {
            return Schema.Lookup(new Guid("{E58FF566-D3D9-4A8E-BE3C-59FFAE2F3EFA}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{E58FF566-D3D9-4A8E-BE3C-59FFAE2F3EFA}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("ExtOpeningAutoDimConditions");
        schemaBuilder.AddSimpleField("View", typeof(ElementId));
        schemaBuilder.AddSimpleField("IsFront", typeof(bool));
        schemaBuilder.AddSimpleField("IsBack", typeof(bool));
        schemaBuilder.AddSimpleField("IsLeft", typeof(bool));
        schemaBuilder.AddSimpleField("IsRight", typeof(bool));
        schemaBuilder.AddSimpleField("DimLeft", typeof(bool));
        schemaBuilder.AddSimpleField("DimRight", typeof(bool));
        schemaBuilder.AddSimpleField("DimCenter", typeof(bool));
        schemaBuilder.AddSimpleField("Rule", typeof(string));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a schema with an ElementId, OffsetLineId, and an int,
    /// ExteriorOrientation.
    /// </summary>
    [Obsolete("InteriorAutoDimLineSchema is deprecated, please use SchemaProvider.InteriorAutoDimLineSchema instead.")]
    public static Schema InteriorAutoDimLineSchema()
    {
        if (Schema.Lookup(new Guid("{18cbf390-46ea-4369-a0fd-5be53d4b433e}")) != null)
        {
            return Schema.Lookup(new Guid("{18cbf390-46ea-4369-a0fd-5be53d4b433e}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{18cbf390-46ea-4369-a0fd-5be53d4b433e}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("InteriorAutoDimLine");
        schemaBuilder.AddSimpleField("OffsetLineId", typeof(ElementId));
        schemaBuilder.AddSimpleField("ExteriorOrientation", typeof(int));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a schema with one ElementId field, Value.
    /// </summary>
    [Obsolete("ReferencePlaneSubCategorySchema is deprecated, please use SchemaProvider.ReferencePlaneSubCategorySchema instead.")]
    public static Schema ReferencePlaneSubCategorySchema()
    {
        if (Schema.Lookup(new Guid("{830C8FC5-3A73-4DEC-AFF9-3C3EB1AD4BA3}")) != null)
        {
            return Schema.Lookup(new Guid("{830C8FC5-3A73-4DEC-AFF9-3C3EB1AD4BA3}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{830C8FC5-3A73-4DEC-AFF9-3C3EB1AD4BA3}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("ReferencePlaneSubCategory");
        schemaBuilder.AddSimpleField("Value", typeof(ElementId));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a container whose Conditions array holds entities of the schema built by
    /// GlobalParameterOptionConditionSchema.
    /// </summary>
    [Obsolete("GlobalParameterOptionSchema is deprecated, please use SchemaProvider.GlobalParameterOptionSchema instead.")]
    public static Schema GlobalParameterOptionSchema()
    {
        if (Schema.Lookup(new Guid("{1E053A2C-FD36-456C-86AE-70D5E9C32B1E}")) != null)
        {
            return Schema.Lookup(new Guid("{1E053A2C-FD36-456C-86AE-70D5E9C32B1E}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{1E053A2C-FD36-456C-86AE-70D5E9C32B1E}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("GlobalParameterOption");
        FieldBuilder fieldBuilder = schemaBuilder.AddArrayField("Conditions", typeof(Entity));
        fieldBuilder.SetSubSchemaGUID(new Guid("{0E993A60-7C95-47B3-9B53-BA7ED3529568}"));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates one condition entry with two strings, Rule and ValueAsString.
    /// </summary>
    [Obsolete("GlobalParameterOptionConditionSchema is deprecated, please use SchemaProvider.GlobalParameterOptionConditionSchema instead.")]
    public static Schema GlobalParameterOptionConditionSchema()
    {
        if (Schema.Lookup(new Guid("{0E993A60-7C95-47B3-9B53-BA7ED3529568}")) != null)
        {
            return Schema.Lookup(new Guid("{0E993A60-7C95-47B3-9B53-BA7ED3529568}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{0E993A60-7C95-47B3-9B53-BA7ED3529568}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("GlobalParameterOptionCondition");
        schemaBuilder.AddSimpleField("Rule", typeof(string));
        schemaBuilder.AddSimpleField("ValueAsString", typeof(string));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a container whose Options array holds entities of the schema built by
    /// WorksetOptionSchema.
    /// </summary>
    [Obsolete("WorksetOptionsSchema is deprecated, please use SchemaProvider.WorksetOptionsSchema instead.")]
    public static Schema WorksetOptionsSchema()
    {
        if (Schema.Lookup(new Guid("{4df0f78d-b95c-417c-abb0-41990a9f46c0}")) != null)
        {
            return Schema.Lookup(new Guid("{4df0f78d-b95c-417c-abb0-41990a9f46c0}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{4df0f78d-b95c-417c-abb0-41990a9f46c0}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("WorksetOptions");
        FieldBuilder fieldBuilder = schemaBuilder.AddArrayField("Options", typeof(Entity));
        fieldBuilder.SetSubSchemaGUID(new Guid("{3a54da8e-87f8-4099-b272-7143fe4aba92}"));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates one workset entry: WorksetId stored as a plain int rather than an
    /// ElementId, plus a string Rule.
    /// </summary>
    [Obsolete("WorksetOptionSchema is deprecated, please use SchemaProvider.WorksetOptionSchema instead.")]
    public static Schema WorksetOptionSchema()
    {
        if (Schema.Lookup(new Guid("{3a54da8e-87f8-4099-b272-7143fe4aba92}")) != null)
        {
            return Schema.Lookup(new Guid("{3a54da8e-87f8-4099-b272-7143fe4aba92}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{3a54da8e-87f8-4099-b272-7143fe4aba92}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("WorksetOption");
        schemaBuilder.AddSimpleField("WorksetId", typeof(int));
        schemaBuilder.AddSimpleField("Rule", typeof(string));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a schema with one string field, Rule. Unlike the other option schemas it
    /// has no Conditions array.
    /// </summary>
    [Obsolete("ObjectOptionSchema is deprecated, please use SchemaProvider.ObjectOptionSchema instead.")]
    public static Schema ObjectOptionSchema()
    {
        if (Schema.Lookup(new Guid("{E827838D-BECE-4D56-B6E2-17D8DAD1A091}")) != null)
        {
            return Schema.Lookup(new Guid("{E827838D-BECE-4D56-B6E2-17D8DAD1A091}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{E827838D-BECE-4D56-B6E2-17D8DAD1A091}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("ObjectOption");
        schemaBuilder.AddSimpleField("Rule", typeof(string));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a schema with one bool field, Value, registered under the name
    /// FlattenedSheets.
    /// </summary>
    [Obsolete("FlattenedSheetSchema is deprecated, please use SchemaProvider.FlattenedSheetSchema instead.")]
    public static Schema FlattenedSheetSchema()
    {
        if (Schema.Lookup(new Guid("{62be0d81-ca1a-4b22-a4dd-d7fe61276196}")) != null)
        {
            return Schema.Lookup(new Guid("{62be0d81-ca1a-4b22-a4dd-d7fe61276196}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{62be0d81-ca1a-4b22-a4dd-d7fe61276196}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("FlattenedSheets");
        schemaBuilder.AddSimpleField("Value", typeof(bool));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a schema with one bool field, Value, registered under the name
    /// SheetsByElements.
    /// </summary>
    [Obsolete("SheetsByElementSchema is deprecated, please use SchemaProvider.SheetsByElementSchema instead.")]
    public static Schema SheetsByElementSchema()
    {
        if (Schema.Lookup(new Guid("{22f4a96e-f500-4057-a06c-2a9302cda943}")) != null)
        {
            return Schema.Lookup(new Guid("{22f4a96e-f500-4057-a06c-2a9302cda943}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{22f4a96e-f500-4057-a06c-2a9302cda943}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("SheetsByElements");
        schemaBuilder.AddSimpleField("Value", typeof(bool));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a container whose Conditions array holds entities of the schema built by
    /// TransformOptionConditionSchema.
    /// </summary>
    [Obsolete("TransformOptionSchema is deprecated, please use SchemaProvider.TransformOptionSchema instead.")]
    public static Schema TransformOptionSchema()
    {
        if (Schema.Lookup(new Guid("{CE5159F9-8BC0-4D4B-BA9E-B31A59BD683D}")) != null)
        {
            return Schema.Lookup(new Guid("{CE5159F9-8BC0-4D4B-BA9E-B31A59BD683D}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{CE5159F9-8BC0-4D4B-BA9E-B31A59BD683D}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("TransformOption");
        FieldBuilder fieldBuilder = schemaBuilder.AddArrayField("Conditions", typeof(Entity));
        fieldBuilder.SetSubSchemaGUID(new Guid("{E2786AD9-62B9-42A2-B005-E22D72B9E990}"));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates one transform condition. It holds a Rule; a Translate flag with X, Y and
    /// Z lengths; a Rotate flag with two plane ids and an angle; a Mirror flag with one plane id;
    /// and a Copy flag. The four doubles each get a spec, as floating-point fields require.
    /// </summary>
    [Obsolete("TransformOptionConditionSchema is deprecated, please use SchemaProvider.TransformOptionConditionSchema instead.")]
    public static Schema TransformOptionConditionSchema()
    {
        if (Schema.Lookup(new Guid("{E2786AD9-62B9-42A2-B005-E22D72B9E990}")) != null)
        {
            return Schema.Lookup(new Guid("{E2786AD9-62B9-42A2-B005-E22D72B9E990}"));
        }
        FieldBuilder fieldBuilder;
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{E2786AD9-62B9-42A2-B005-E22D72B9E990}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("TransformOptionCondition");
        schemaBuilder.AddSimpleField("Rule", typeof(string));
        schemaBuilder.AddSimpleField("Translate", typeof(bool));
        // X, Y and Z are lengths, so reads and writes convert through a unit into feet, Revit's
        // internal length unit, just as in AutoDimSpacingSchema.
        fieldBuilder = schemaBuilder.AddSimpleField("X", typeof(double));
        fieldBuilder.SetSpec(SpecTypeId.Length);
        fieldBuilder = schemaBuilder.AddSimpleField("Y", typeof(double));
        fieldBuilder.SetSpec(SpecTypeId.Length);
        fieldBuilder = schemaBuilder.AddSimpleField("Z", typeof(double));
        fieldBuilder.SetSpec(SpecTypeId.Length);
        schemaBuilder.AddSimpleField("Rotate", typeof(bool));
        schemaBuilder.AddSimpleField("RotatePlane1", typeof(ElementId));
        schemaBuilder.AddSimpleField("RotatePlane2", typeof(ElementId));
        // RotateAngle uses the angle spec, so it is stored in radians. Example: setting 90 with
        // degrees as the unit stores about 1.5708.
        fieldBuilder = schemaBuilder.AddSimpleField("RotateAngle", typeof(double));
        fieldBuilder.SetSpec(SpecTypeId.Angle);
        schemaBuilder.AddSimpleField("Mirror", typeof(bool));
        schemaBuilder.AddSimpleField("MirrorPlane", typeof(ElementId));
        schemaBuilder.AddSimpleField("Copy", typeof(bool));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a schema with one XYZ field, Value. XYZ is a floating-point type, so it
    /// also needs a spec; Custom is used here. System.Guid is written out in full but is the same
    /// type as Guid elsewhere in this class.
    /// </summary>
    [Obsolete("ViewSectionMarkerSchema is deprecated, please use SchemaProvider.ViewSectionMarkerSchema instead.")]
    public static Schema ViewSectionMarkerSchema()
    {
        if (Schema.Lookup(new System.Guid("{78e233fe-d747-4057-9da8-f7da9fddf945}")) != null)
        {
            return Schema.Lookup(new System.Guid("{78e233fe-d747-4057-9da8-f7da9fddf945}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new System.Guid("{78e233fe-d747-4057-9da8-f7da9fddf945}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("ViewSectionMarker");
        FieldBuilder fieldBuilder = schemaBuilder.AddSimpleField("Value", typeof(XYZ));
        fieldBuilder.SetSpec(SpecTypeId.Custom);
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a schema with one XYZ field, Value, set up exactly like
    /// ViewSectionMarkerSchema but under its own GUID and name.
    /// </summary>
    [Obsolete("AuthoredViewOriginSchema is deprecated, please use SchemaProvider.AuthoredViewOriginSchema instead.")]
    public static Schema AuthoredViewOriginSchema()
    {
        if (Schema.Lookup(new System.Guid("{6b1d9c72-2f84-4a3e-9c15-8d47e0b3a5f1}")) != null)
        {
            return Schema.Lookup(new System.Guid("{6b1d9c72-2f84-4a3e-9c15-8d47e0b3a5f1}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new System.Guid("{6b1d9c72-2f84-4a3e-9c15-8d47e0b3a5f1}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("AuthoredViewOrigin");
        FieldBuilder fieldBuilder = schemaBuilder.AddSimpleField("Value", typeof(XYZ));
        fieldBuilder.SetSpec(SpecTypeId.Custom);
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a container whose Conditions array holds entities of the schema built by
    /// PropertyOptionConditionSchema. BatchPropertyOptionSchema nests this container inside each
    /// batch entry, so its GUID is referenced from two places.
    /// </summary>
    [Obsolete("PropertyOptionSchema is deprecated, please use SchemaProvider.PropertyOptionSchema instead.")]
    public static Schema PropertyOptionSchema()
    {
        if (Schema.Lookup(new Guid("{0F63B8B0-B5BB-436C-AAB1-B9A18AE37EC7}")) != null)
        {
            return Schema.Lookup(new Guid("{0F63B8B0-B5BB-436C-AAB1-B9A18AE37EC7}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{0F63B8B0-B5BB-436C-AAB1-B9A18AE37EC7}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("PropertyOption");
        FieldBuilder fieldBuilder = schemaBuilder.AddArrayField("Conditions", typeof(Entity));
        fieldBuilder.SetSubSchemaGUID(new Guid("{796E958A-EEC3-49BC-8A94-51540AAF6D9E}"));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates one property condition: a string Rule, a ParameterId, and a value held
    /// either as an ElementId, AsElementId, or as a string, AsString.
    /// </summary>
    [Obsolete("PropertyOptionConditionSchema is deprecated, please use SchemaProvider.PropertyOptionConditionSchema instead.")]
    public static Schema PropertyOptionConditionSchema()
    {
        if (Schema.Lookup(new Guid("{796E958A-EEC3-49BC-8A94-51540AAF6D9E}")) != null)
        {
            return Schema.Lookup(new Guid("{796E958A-EEC3-49BC-8A94-51540AAF6D9E}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{796E958A-EEC3-49BC-8A94-51540AAF6D9E}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("PropertyOptionCondition");
        schemaBuilder.AddSimpleField("Rule", typeof(string));
        schemaBuilder.AddSimpleField("ParameterId", typeof(ElementId));
        schemaBuilder.AddSimpleField("AsElementId", typeof(ElementId));
        schemaBuilder.AddSimpleField("AsString", typeof(string));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a container whose Conditions array holds entities of the schema built by
    /// LinkedFileOptionConditionSchema.
    /// </summary>
    [Obsolete("LinkedFileOptionSchema is deprecated, please use SchemaProvider.LinkedFileOptionSchema instead.")]
    public static Schema LinkedFileOptionSchema()
    {
        if (Schema.Lookup(new Guid("{de7f0b5e-345f-4f48-9c4c-3f08f2f79220}")) != null)
        {
            return Schema.Lookup(new Guid("{de7f0b5e-345f-4f48-9c4c-3f08f2f79220}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{de7f0b5e-345f-4f48-9c4c-3f08f2f79220}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("LinkedFileOption");
        FieldBuilder fieldBuilder = schemaBuilder.AddArrayField("Conditions", typeof(Entity));
        fieldBuilder.SetSubSchemaGUID(new Guid("{f5d6ea7d-94fd-4039-987e-df1085beba32}"));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates one linked-file condition with a string Rule, two string fields,
    /// FileAddress and NewFileAddress, and a bool, Ischecked. Field names are matched exactly, so
    /// callers must use this spelling.
    /// </summary>
    [Obsolete("LinkedFileOptionConditionSchema is deprecated, please use SchemaProvider.LinkedFileOptionConditionSchema instead.")]
    public static Schema LinkedFileOptionConditionSchema()
    {
        if (Schema.Lookup(new Guid("{f5d6ea7d-94fd-4039-987e-df1085beba32}")) != null)
        {
            return Schema.Lookup(new Guid("{f5d6ea7d-94fd-4039-987e-df1085beba32}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{f5d6ea7d-94fd-4039-987e-df1085beba32}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("LinkedFileOptionCondition");
        schemaBuilder.AddSimpleField("Rule", typeof(string));
        schemaBuilder.AddSimpleField("FileAddress", typeof(string));
        schemaBuilder.AddSimpleField("NewFileAddress", typeof(string));
        schemaBuilder.AddSimpleField("Ischecked", typeof(bool));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates the top of a four-level nest. BatchPropertyOptions holds an array of
    /// BatchPropertyOption entities; each of these holds one PropertyOption entity, which in turn
    /// holds PropertyOptionCondition entities. Each level's subschema GUID must match the accessor
    /// below it.
    /// </summary>
    [Obsolete("BatchPropertyOptionsSchema is deprecated, please use SchemaProvider.BatchPropertyOptionsSchema instead.")]
    public static Schema BatchPropertyOptionsSchema()
    {
        if (Schema.Lookup(new Guid("{578AF20B-2F03-4C6D-9196-2EC8FC5C8F2E}")) != null)
        {
            return Schema.Lookup(new Guid("{578AF20B-2F03-4C6D-9196-2EC8FC5C8F2E}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{578AF20B-2F03-4C6D-9196-2EC8FC5C8F2E}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("BatchPropertyOptions");
        FieldBuilder fieldBuilder = schemaBuilder.AddArrayField("Options", typeof(Entity));
        fieldBuilder.SetSubSchemaGUID(new Guid("{1817DAEC-7C55-4374-BC9F-013750219941}"));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates one batch entry: its own Guid value, a Name, a Category ElementId, an
    /// IsDisabled flag, one nested PropertyOption entity and an array of filter entities.
    /// </summary>
    [Obsolete("BatchPropertyOptionSchema is deprecated, please use SchemaProvider.BatchPropertyOptionSchema instead.")]
    public static Schema BatchPropertyOptionSchema()
    {
        if (Schema.Lookup(new Guid("{1817DAEC-7C55-4374-BC9F-013750219941}")) != null)
        {
            return Schema.Lookup(new Guid("{1817DAEC-7C55-4374-BC9F-013750219941}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{1817DAEC-7C55-4374-BC9F-013750219941}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("BatchPropertyOption");
        // A Guid field is stored natively and is read back with the Guid type; it is a value
        // inside the entity, not a link to any schema.
        schemaBuilder.AddSimpleField("GUID", typeof(Guid));
        schemaBuilder.AddSimpleField("Name", typeof(string));
        schemaBuilder.AddSimpleField("Category", typeof(ElementId));
        schemaBuilder.AddSimpleField("IsDisabled", typeof(bool));
        // A simple Entity field holds exactly one nested entity, so each batch entry carries a
        // whole PropertyOption container together with its own Conditions array.
        FieldBuilder fieldBuilder = schemaBuilder.AddSimpleField("PropertyOption", typeof(Entity));
        fieldBuilder.SetSubSchemaGUID(new Guid("{0F63B8B0-B5BB-436C-AAB1-B9A18AE37EC7}"));
        // The same fieldBuilder variable is reused for the Filters array. Each SetSubSchemaGUID
        // applies only to the field just added, which keeps the two nested types apart.
        fieldBuilder = schemaBuilder.AddArrayField("Filters", typeof(Entity));
        fieldBuilder.SetSubSchemaGUID(new Guid("{E13E0843-BB6D-4362-9B76-9D2CCDA158A5}"));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a filter whose Conditions array holds entities of the schema built by
    /// BatchPropertyOptionFilterConditionSchema.
    /// </summary>
    [Obsolete("BatchPropertyOptionFilterSchema is deprecated, please use SchemaProvider.BatchPropertyOptionFilterSchema instead.")]
    public static Schema BatchPropertyOptionFilterSchema()
    {
        if (Schema.Lookup(new Guid("{E13E0843-BB6D-4362-9B76-9D2CCDA158A5}")) != null)
        {
            return Schema.Lookup(new Guid("{E13E0843-BB6D-4362-9B76-9D2CCDA158A5}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{E13E0843-BB6D-4362-9B76-9D2CCDA158A5}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("BatchPropertyOptionFilter");
        FieldBuilder fieldBuilder = schemaBuilder.AddArrayField("Conditions", typeof(Entity));
        fieldBuilder.SetSubSchemaGUID(new Guid("{4EEC1D08-BBB0-4ED9-82C7-F4DBFD8C7790}"));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates one filter condition: a ParameterId, an IsEqual flag, and a value held
    /// either as an ElementId, AsElementId, or as a string, AsString.
    /// </summary>
    [Obsolete("BatchPropertyOptionFilterConditionSchema is deprecated, please use SchemaProvider.BatchPropertyOptionFilterConditionSchema instead.")]
    public static Schema BatchPropertyOptionFilterConditionSchema()
    {
        if (Schema.Lookup(new Guid("{4EEC1D08-BBB0-4ED9-82C7-F4DBFD8C7790}")) != null)
        {
            return Schema.Lookup(new Guid("{4EEC1D08-BBB0-4ED9-82C7-F4DBFD8C7790}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{4EEC1D08-BBB0-4ED9-82C7-F4DBFD8C7790}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("BatchPropertyOptionFilterCondition");
        schemaBuilder.AddSimpleField("ParameterId", typeof(ElementId));
        schemaBuilder.AddSimpleField("IsEqual", typeof(bool));
        schemaBuilder.AddSimpleField("AsElementId", typeof(ElementId));
        schemaBuilder.AddSimpleField("AsString", typeof(string));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a schema with one array of Guid values, GUIDS. Nothing in the definition
    /// ties these values to any schema or element.
    /// </summary>
    [Obsolete("IncludeBatchOptionsSchema is deprecated, please use SchemaProvider.IncludeBatchOptionsSchema instead.")]
    public static Schema IncludeBatchOptionsSchema()
    {
        if (Schema.Lookup(new Guid("{B2C369C5-7676-4806-9A91-85FEADCA2029}")) != null)
        {
            return Schema.Lookup(new Guid("{B2C369C5-7676-4806-9A91-85FEADCA2029}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{B2C369C5-7676-4806-9A91-85FEADCA2029}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("IncludeBatchOptions");
        schemaBuilder.AddArrayField("GUIDS", typeof(Guid));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a schema with one array of Guid values, GUIDS, shaped like
    /// IncludeBatchOptionsSchema but under a separate GUID, so their data never mixes.
    /// </summary>
    [Obsolete("ExcludeBatchOptionsSchema is deprecated, please use SchemaProvider.ExcludeBatchOptionsSchema instead.")]
    public static Schema ExcludeBatchOptionsSchema()
    {
        if (Schema.Lookup(new Guid("{4DC41746-ACAB-4045-9EB6-2B3A33ED8026}")) != null)
        {
            return Schema.Lookup(new Guid("{4DC41746-ACAB-4045-9EB6-2B3A33ED8026}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{4DC41746-ACAB-4045-9EB6-2B3A33ED8026}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("ExcludeBatchOptions");
        schemaBuilder.AddArrayField("GUIDS", typeof(Guid));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a container whose Conditions array holds entities of the schema built by
    /// TextOptionConditionSchema.
    /// </summary>
    [Obsolete("TextOptionSchema is deprecated, please use SchemaProvider.TextOptionSchema instead.")]
    public static Schema TextOptionSchema()
    {
        if (Schema.Lookup(new Guid("{BAC6900B-EE7F-4617-AB6B-1396CADD361E}")) != null)
        {
            return Schema.Lookup(new Guid("{BAC6900B-EE7F-4617-AB6B-1396CADD361E}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{BAC6900B-EE7F-4617-AB6B-1396CADD361E}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("TextOption");
        FieldBuilder fieldBuilder = schemaBuilder.AddArrayField("Conditions", typeof(Entity));
        fieldBuilder.SetSubSchemaGUID(new Guid("{68F77979-3722-4F19-8E00-224946416A8B}"));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates one text condition with string fields Rule, Prefix, Text and Suffix, and
    /// a bool, ReplaceText.
    /// </summary>
    [Obsolete("TextOptionConditionSchema is deprecated, please use SchemaProvider.TextOptionConditionSchema instead.")]
    public static Schema TextOptionConditionSchema()
    {
        if (Schema.Lookup(new Guid("{68F77979-3722-4F19-8E00-224946416A8B}")) != null)
        {
            return Schema.Lookup(new Guid("{68F77979-3722-4F19-8E00-224946416A8B}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{68F77979-3722-4F19-8E00-224946416A8B}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("TextOptionCondition");
        schemaBuilder.AddSimpleField("Rule", typeof(string));
        schemaBuilder.AddSimpleField("Prefix", typeof(string));
        schemaBuilder.AddSimpleField("Text", typeof(string));
        schemaBuilder.AddSimpleField("Suffix", typeof(string));
        schemaBuilder.AddSimpleField("ReplaceText", typeof(bool));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Same older-or-newer choice as LotViewSheetSetSchema for the ObjectOptionLabel pair. Without
    /// an element the result is always the newer schema with a Value field.
    /// </summary>
    [Obsolete("ObjectOptionLabelSchema is deprecated, please use SchemaProvider.ObjectOptionLabelSchema instead.")]
    public static Schema ObjectOptionLabelSchema(Element element = null)
    {
        string oldGuid_ObjectOptionLabel = "{8D2259DA-1A5B-405A-B254-D0657B284BEE}";
        string newGuid_ObjectOptionLabel = "{E4E00C1E-6605-422B-9890-EF29DF40956E}";
        Schema schema1 = GetSchema(oldGuid_ObjectOptionLabel, "ObjectOptionLabel", false);
        if (element != null && element.GetEntity(schema1).IsValid())
        {
            return schema1;
        }

        return GetSchema(newGuid_ObjectOptionLabel, "ObjectOptionLabel", true);
    }

    /// <summary>
    /// Same older-or-newer choice for the PropertyOptionLabel pair: the older, field-less schema
    /// only when the given element already carries it.
    /// </summary>
    [Obsolete("PropertyOptionLabelSchema is deprecated, please use SchemaProvider.PropertyOptionLabelSchema instead.")]
    public static Schema PropertyOptionLabelSchema(Element element = null)
    {
        string oldGuid_PropertyOptionLabel = "{E894A214-B191-4A86-8B29-8841B6990D31}";
        string newGuid_PropertyOptionLabel = "{D801EADC-C2F8-4771-90FC-2B7C1596A5E8}";
        Schema schema1 = GetSchema(oldGuid_PropertyOptionLabel, "PropertyOptionLabel", false);
        if (element != null && element.GetEntity(schema1).IsValid())
        {
            return schema1;
        }

        return GetSchema(newGuid_PropertyOptionLabel, "PropertyOptionLabel", true);
    }

    /// <summary>
    /// Same older-or-newer choice for the LinkedFileOptionLabel pair. Both GUID strings must match
    /// the LinkedFileOptionLabel row, or GetSchema throws ArgumentException.
    /// </summary>
    [Obsolete("LinkedFileOptionLabelSchema is deprecated, please use SchemaProvider.LinkedFileOptionLabelSchema instead.")]
    public static Schema LinkedFileOptionLabelSchema(Element element = null)
    {
        string oldGuid_LinkedFileOptionLabel = "{236D3FFB-16D3-43E2-BECB-3CF1AF009DDD}";
        string newGuid_LinkedFileOptionLabel = "{CD13B309-A31F-412A-BCE3-8D8D28442846}";
        Schema schema1 = GetSchema(oldGuid_LinkedFileOptionLabel, "LinkedFileOptionLabel", false);
        if (element != null && element.GetEntity(schema1).IsValid())
        {
            return schema1;
        }

        return GetSchema(newGuid_LinkedFileOptionLabel, "LinkedFileOptionLabel", true);
    }

    /// <summary>
    /// Same older-or-newer choice for the TextOptionLabel pair.
    /// </summary>
    [Obsolete("TextOptionLabelSchema is deprecated, please use SchemaProvider.TextOptionLabelSchema instead.")]
    public static Schema TextOptionLabelSchema(Element element = null)
    {
        string oldGuid_TextOptionLabel = "{53529873-E8A8-4BAC-8435-9F20C6C4E746}";
        string newGuid_TextOptionLabel = "{27D0F3E2-9C50-4A7D-987A-F8CFE5687F56}";
        Schema schema1 = GetSchema(oldGuid_TextOptionLabel, "TextOptionLabel", false);
        if (element != null && element.GetEntity(schema1).IsValid())
        {
            return schema1;
        }

        return GetSchema(newGuid_TextOptionLabel, "TextOptionLabel", true);
    }

    /// <summary>
    /// Same older-or-newer choice for the TransformOptionLabel pair; the older schema is registered
    /// on every call, whichever one is returned.
    /// </summary>
    [Obsolete("TransformOptionLabelSchema is deprecated, please use SchemaProvider.TransformOptionLabelSchema instead.")]
    public static Schema TransformOptionLabelSchema(Element element = null)
    {
        string oldGuid_TransformOptionLabel = "{96F4249C-0D82-4AC9-B36A-0C2A4D379491}";
        string newGuid_TransformOptionLabel = "{8DF25213-F606-4387-A2BB-FAFBBBBDE1DE}";
        Schema schema1 = GetSchema(oldGuid_TransformOptionLabel, "TransformOptionLabel", false);
        if (element != null && element.GetEntity(schema1).IsValid())
        {
            return schema1;
        }

        return GetSchema(newGuid_TransformOptionLabel, "TransformOptionLabel", true);
    }

    /// <summary>
    /// Same older-or-newer choice for the ExtOpeningAutoDimLabel pair.
    /// </summary>
    [Obsolete("ExtOpeningAutoDimLabelSchema is deprecated, please use SchemaProvider.ExtOpeningAutoDimLabelSchema instead.")]
    public static Schema ExtOpeningAutoDimLabelSchema(Element element = null)
    {
        string oldGuid_ExtOpeningAutoDimLabel = "{94EB0793-060B-441C-8FA0-5E9D3933DA3B}";
        string newGuid_ExtOpeningAutoDimLabel = "{7D2188D2-6B9E-4D96-8F01-C7B2733358D3}";
        Schema schema1 = GetSchema(oldGuid_ExtOpeningAutoDimLabel, "ExtOpeningAutoDimLabel", false);
        if (element != null && element.GetEntity(schema1).IsValid())
        {
            return schema1;
        }

        return GetSchema(newGuid_ExtOpeningAutoDimLabel, "ExtOpeningAutoDimLabel", true);
    }

    /// <summary>
    /// Same older-or-newer choice for the IntAutoDimLineLabels pair. Its older GUID is lowercase,
    /// matching its row in GetListSchemaUpgrade exactly.
    /// </summary>
    [Obsolete("IntAutoDimLineLabelsSchema is deprecated, please use SchemaProvider.IntAutoDimLineLabelsSchema instead.")]
    public static Schema IntAutoDimLineLabelsSchema(Element element = null)
    {
        string oldGuid_IntAutoDimLineLabels = "{ba8b303d-58e7-4a39-8b5c-117f3d7b2bab}";
        string newGuid_IntAutoDimLineLabels = "{0A224B2C-A48D-4CDE-BFF0-742B4CE29B5B}";
        Schema schema1 = GetSchema(oldGuid_IntAutoDimLineLabels, "IntAutoDimLineLabels", false);
        if (element != null && element.GetEntity(schema1).IsValid())
        {
            return schema1;
        }

        return GetSchema(newGuid_IntAutoDimLineLabels, "IntAutoDimLineLabels", true);
    }

    /// <summary>
    /// Same older-or-newer choice for the IntAutoDimWallOverrideLabel pair. Its older GUID is also
    /// lowercase and has to stay identical to the listed text.
    /// </summary>
    [Obsolete("IntAutoDimWallOverrideLabelSchema is deprecated, please use SchemaProvider.IntAutoDimWallOverrideLabelSchema instead.")]
    public static Schema IntAutoDimWallOverrideLabelSchema(Element element = null)
    {
        string oldGuid_IntAutoDimWallOverrideLabel = "{8626f72a-ba1c-46b9-a012-0a1476a6ee6f}";
        string newGuid_IntAutoDimWallOverrideLabel = "{9C5DA193-C25D-4964-AA16-4C948851290D}";
        Schema schema1 = GetSchema(oldGuid_IntAutoDimWallOverrideLabel, "IntAutoDimWallOverrideLabel", false);
        if (element != null && element.GetEntity(schema1).IsValid())
        {
            return schema1;
        }

        return GetSchema(newGuid_IntAutoDimWallOverrideLabel, "IntAutoDimWallOverrideLabel", true);
    }

    /// <summary>
    /// Same older-or-newer choice for the ScopeBoxOptionLabel pair, the last row of
    /// GetListSchemaUpgrade.
    /// </summary>
    [Obsolete("ScopeBoxOptionLabelSchema is deprecated, please use SchemaProvider.ScopeBoxOptionLabelSchema instead.")]
    public static Schema ScopeBoxOptionLabelSchema(Element element = null)
    {
        string oldGuid_ScopeBoxOptionLabel = "{EC60853C-7D67-4B0B-81DD-44CB8A24B487}";
        string newGuid_ScopeBoxOptionLabel = "{FD1C7306-1383-420B-BBEC-9F9FF5FDC7D5}";
        Schema schema1 = GetSchema(oldGuid_ScopeBoxOptionLabel, "ScopeBoxOptionLabel", false);
        if (element != null && element.GetEntity(schema1).IsValid())
        {
            return schema1;
        }

        return GetSchema(newGuid_ScopeBoxOptionLabel, "ScopeBoxOptionLabel", true);
    }

    /// <summary>
    /// Returns or creates a container whose Conditions array holds entities of the schema built by
    /// ScopeBoxOptionConditionSchema.
    /// </summary>
    [Obsolete("ScopeBoxOptionSchema is deprecated, please use SchemaProvider.ScopeBoxOptionSchema instead.")]
    public static Schema ScopeBoxOptionSchema()
    {
        if (Schema.Lookup(new Guid("{28CE066A-A032-4C94-A581-0E0C6870D3D6}")) != null)
        {
            return Schema.Lookup(new Guid("{28CE066A-A032-4C94-A581-0E0C6870D3D6}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{28CE066A-A032-4C94-A581-0E0C6870D3D6}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("ScopeBoxOption");
        FieldBuilder fieldBuilder = schemaBuilder.AddArrayField("Conditions", typeof(Entity));
        fieldBuilder.SetSubSchemaGUID(new Guid("{93273BEA-8D81-4086-AFE8-0FB0784312C1}"));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates one scope-box condition: a string Rule and four plane ElementIds, two
    /// labelled From and two labelled To.
    /// </summary>
    [Obsolete("ScopeBoxOptionConditionSchema is deprecated, please use SchemaProvider.ScopeBoxOptionConditionSchema instead.")]
    public static Schema ScopeBoxOptionConditionSchema()
    {
        if (Schema.Lookup(new Guid("{93273BEA-8D81-4086-AFE8-0FB0784312C1}")) != null)
        {
            return Schema.Lookup(new Guid("{93273BEA-8D81-4086-AFE8-0FB0784312C1}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{93273BEA-8D81-4086-AFE8-0FB0784312C1}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("ScopeBoxOptionCondition");
        schemaBuilder.AddSimpleField("Rule", typeof(string));
        schemaBuilder.AddSimpleField("FromPlane1", typeof(ElementId));
        schemaBuilder.AddSimpleField("FromPlane2", typeof(ElementId));
        schemaBuilder.AddSimpleField("ToPlane1", typeof(ElementId));
        schemaBuilder.AddSimpleField("ToPlane2", typeof(ElementId));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a schema with one string field, Value; its registered name keeps the
    /// Schema suffix that the other accessors leave out.
    /// </summary>
    [Obsolete("AutoGenerateCodeSchema is deprecated, please use SchemaProvider.AutoGenerateCodeSchema instead.")]
    public static Schema AutoGenerateCodeSchema()
    {
        if (Schema.Lookup(new Guid("{266F0E81-3543-4A66-A6C0-C89954F5EA91}")) != null)
        {
            return Schema.Lookup(new Guid("{266F0E81-3543-4A66-A6C0-C89954F5EA91}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{266F0E81-3543-4A66-A6C0-C89954F5EA91}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("AutoGenerateCodeSchema");
        schemaBuilder.AddSimpleField("Value", typeof(string));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a schema with two ElementId fields, ToPlane1Id and ToPlane2Id.
    /// </summary>
    [Obsolete("RdoConverterSettingsSchema is deprecated, please use SchemaProvider.RdoConverterSettingsSchema instead.")]
    public static Schema RdoConverterSettingsSchema()
    {
        if (Schema.Lookup(new Guid("{A3F7C2D1-84E6-4B9A-BC31-5D2E7F0A9C48}")) != null)
        {
            return Schema.Lookup(new Guid("{A3F7C2D1-84E6-4B9A-BC31-5D2E7F0A9C48}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{A3F7C2D1-84E6-4B9A-BC31-5D2E7F0A9C48}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("RdoConverterSettings");
        schemaBuilder.AddSimpleField("ToPlane1Id", typeof(ElementId));
        schemaBuilder.AddSimpleField("ToPlane2Id", typeof(ElementId));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a schema with one string field, DisplayMode. It is the only public schema
    /// accessor here without an Obsolete attribute.
    /// </summary>
    public static Schema GarbeRenTableSchema()
    {
        if (Schema.Lookup(new Guid("{D4A2F8E1-7B3C-4D5E-9A1F-6C8B0E2D4F7A}")) != null)
        {
            return Schema.Lookup(new Guid("{D4A2F8E1-7B3C-4D5E-9A1F-6C8B0E2D4F7A}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{D4A2F8E1-7B3C-4D5E-9A1F-6C8B0E2D4F7A}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("GarbeRenTable");
        schemaBuilder.AddSimpleField("DisplayMode", typeof(string));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a schema with one string field, Value.
    /// </summary>
    [Obsolete("MultiFamilySolveDataSchema is deprecated, please use SchemaProvider.MultiFamilySolveDataSchema instead.")]
    public static Schema MultiFamilySolveDataSchema()
    {
        if (Schema.Lookup(new Guid("{88506091-5136-4598-B6CD-5A9924AA6E3E}")) != null)
        {
            return Schema.Lookup(new Guid("{88506091-5136-4598-B6CD-5A9924AA6E3E}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{88506091-5136-4598-B6CD-5A9924AA6E3E}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("MultiFamilySolveData");
        schemaBuilder.AddSimpleField("Value", typeof(string));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a schema with one string field, GridSettings.
    /// </summary>
    [Obsolete("VillageGridSettingsSchema is deprecated, please use SchemaProvider.VillageGridSettingsSchema instead.")]
    public static Schema VillageGridSettingsSchema()
    {
        if (Schema.Lookup(new Guid("{B7E4A1D3-92F6-4C8B-A5D1-3E7F9B2C6A48}")) != null)
        {
            return Schema.Lookup(new Guid("{B7E4A1D3-92F6-4C8B-A5D1-3E7F9B2C6A48}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{B7E4A1D3-92F6-4C8B-A5D1-3E7F9B2C6A48}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("VillageGridSettings");
        schemaBuilder.AddSimpleField("GridSettings", typeof(string));
        return schemaBuilder.Finish();
    }

    /// <summary>
    /// Returns or creates a schema with one string field, QuadrantData, built with the same
    /// lookup-then-build steps as every plain accessor in this class.
    /// </summary>
    [Obsolete("VillageQuadrantDataSchema is deprecated, please use SchemaProvider.VillageQuadrantDataSchema instead.")]
    public static Schema VillageQuadrantDataSchema()
    {
        if (Schema.Lookup(new Guid("{C8F5B2E4-A3D7-4E9C-B6E2-4F8A0C3D7B59}")) != null)
        {
            return Schema.Lookup(new Guid("{C8F5B2E4-A3D7-4E9C-B6E2-4F8A0C3D7B59}"));
        }
        SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("{C8F5B2E4-A3D7-4E9C-B6E2-4F8A0C3D7B59}"));
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Public);
        schemaBuilder.SetSchemaName("VillageQuadrantData");
        schemaBuilder.AddSimpleField("QuadrantData", typeof(string));
        return schemaBuilder.Finish();
    }
}
