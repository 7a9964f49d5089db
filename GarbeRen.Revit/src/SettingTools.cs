using Autodesk.Revit.DB.ExtensibleStorage;
using GarbeRen.Common;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;

namespace GarbeRen.Revit
{
    /// <summary>
    /// The add-in's settings at three levels: machine settings (AppSettingDao), project settings kept
    /// as extensible-storage entities on the document's project information (one "Value" field per
    /// setting), and the per-element settings that DocumentSettingDao reads and writes. A save opens
    /// its own transaction unless the caller already has one open.
    /// </summary>
    public static partial class SettingTools
    {
        /// <summary>Set by ExtApp when the add-in starts.</summary>
        public static AppSettingDao appSetting = new AppSettingDao();

        #region Machine settings
        /// <summary>The stored value of name, or null when it was never saved.</summary>
        public static string GetAppSetting(string name)
        {
            Logger.LogDebug($"{nameof(SettingTools)}.{nameof(GetAppSetting)}");
            return appSetting.GetAppSetting(name);
        }

        public static void SaveAppSetting(string name, string value)
        {
            Logger.LogDebug($"{nameof(SettingTools)}.{nameof(SaveAppSetting)}");
            appSetting.SaveAppSetting(name, value);
        }
        #endregion

        #region Project settings (entities on the project information)
        private static IElementDao ProjectElement(Document doc) => ElementDaoFactory.Create(doc.ProjectInformation);

        private static IEntityDao GetProjectEntity(Document doc, SchemaDto schema) => ProjectElement(doc).GetEntity(schema);

        /// <summary>
        /// Runs save inside the caller's open transaction, or in one of its own.
        /// </summary>
        private static void Modify(Document doc, string name, Action save)
        {
            if (doc.IsModifiable)
            {
                save();
                return;
            }
            using (var t = new Transaction(doc, name))
            {
                t.Start();
                save();
                t.Commit();
            }
        }

        /// <summary>Writes value to the setting's Value field, replacing any stored entity.</summary>
        private static void SaveProjectValue<T>(Document doc, SchemaDto schema, T value)
        {
            Modify(doc, "Save GarbeRen setting", () =>
            {
                IEntityDao entity = EntityDao.EntityDaoFactory.CreateFromSchema(schema);
                entity.Set<T>("Value", value);
                ProjectElement(doc).SetEntity(entity);
            });
        }

        private static void DeleteProjectValue(Document doc, SchemaDto schema)
        {
            Modify(doc, "Save GarbeRen setting", () => ProjectElement(doc).DeleteEntity(schema));
        }

        /// <summary>Null when the setting was never saved.</summary>
        public static ElementId GetElemIdProjectSetting(Document doc, SchemaDto schema)
        {
            Logger.LogDebug($"{nameof(SettingTools)}.{nameof(GetElemIdProjectSetting)}");
            IEntityDao entity = GetProjectEntity(doc, schema);
            return entity.IsValid() ? entity.Get<ElementId>("Value") : null;
        }

        /// <summary>A null id removes the setting.</summary>
        public static void SaveElemIdProjectSetting(Document doc, SchemaDto schema, ElementId value)
        {
            Logger.LogDebug($"{nameof(SettingTools)}.{nameof(SaveElemIdProjectSetting)}");
            if (value is null) DeleteProjectValue(doc, schema);
            else SaveProjectValue(doc, schema, value);
        }

        /// <summary>
        /// An unsaved setting reads as null when returnNull is set, otherwise as an empty string.
        /// </summary>
        public static string GetGeneralProjectSetting(Document doc, SchemaDto schema, bool returnNull)
        {
            Logger.LogDebug($"{nameof(SettingTools)}.{nameof(GetGeneralProjectSetting)}");
            IEntityDao entity = GetProjectEntity(doc, schema);
            if (entity.IsValid()) return entity.Get<string>("Value");
            return returnNull ? null : "";
        }

        /// <summary>An empty value removes the setting, so it reads back as unsaved.</summary>
        public static void SaveGeneralProjectSetting(Document doc, SchemaDto schema, string value)
        {
            Logger.LogDebug($"{nameof(SettingTools)}.{nameof(SaveGeneralProjectSetting)}");
            if (string.IsNullOrEmpty(value)) DeleteProjectValue(doc, schema);
            else SaveProjectValue(doc, schema, value);
        }

        /// <summary>False when the setting was never saved.</summary>
        public static bool GetBoolProjectSetting(Document doc, SchemaDto schema)
        {
            Logger.LogDebug($"{nameof(SettingTools)}.{nameof(GetBoolProjectSetting)}");
            IEntityDao entity = GetProjectEntity(doc, schema);
            return entity.IsValid() && entity.Get<bool>("Value");
        }

        public static void SaveBoolProjectSetting(Document doc, SchemaDto schema, bool value)
        {
            Logger.LogDebug($"{nameof(SettingTools)}.{nameof(SaveBoolProjectSetting)}");
            SaveProjectValue(doc, schema, value);
        }

        /// <summary>-1 when the setting was never saved.</summary>
        public static int GetIntegerProjectSetting(Document doc, SchemaDto schema)
        {
            Logger.LogDebug($"{nameof(SettingTools)}.{nameof(GetIntegerProjectSetting)}");
            IEntityDao entity = GetProjectEntity(doc, schema);
            return entity.IsValid() ? entity.Get<int>("Value") : -1;
        }

        public static void SaveIntegerProjectSetting(Document doc, SchemaDto schema, int value)
        {
            Logger.LogDebug($"{nameof(SettingTools)}.{nameof(SaveIntegerProjectSetting)}");
            SaveProjectValue(doc, schema, value);
        }

        /// <summary>Whether sheets are made per element when a solved set is exported.</summary>
        public static bool GetSheetByElementSetting(Document doc)
        {
            return GetBoolProjectSetting(doc, SchemaProvider.SheetsByElementSchema());
        }

        /// <summary>
        /// The sheet set and PDF export setting used for QC option-set output, or null when none
        /// was chosen.
        /// </summary>
        public static Tuple<ElementId, ElementId> GetQcPdfExportSetting(Document doc)
        {
            Logger.LogDebug($"{nameof(SettingTools)}.{nameof(GetQcPdfExportSetting)}");
            IEntityDao entity = GetProjectEntity(doc, SchemaProvider.QcPdfExportSettingSchema());
            if (!entity.IsValid()) return null;
            return Tuple.Create(entity.Get<ElementId>("ViewSheetSet"), entity.Get<ElementId>("ExportPDFSettings"));
        }

        /// <summary>Either id may be null; an unset id is stored as InvalidElementId.</summary>
        public static void SaveQcPdfExportSetting(Document doc, ElementId viewSheetSetId, ElementId exportPDFSettingsId)
        {
            Logger.LogDebug($"{nameof(SettingTools)}.{nameof(SaveQcPdfExportSetting)}");
            SchemaDto schema = SchemaProvider.QcPdfExportSettingSchema();
            Modify(doc, "Save QC PDF export setting", () =>
            {
                IEntityDao entity = EntityDao.EntityDaoFactory.CreateFromSchema(schema);
                entity.Set<ElementId>("ViewSheetSet", viewSheetSetId ?? ElementId.InvalidElementId);
                entity.Set<ElementId>("ExportPDFSettings", exportPDFSettingsId ?? ElementId.InvalidElementId);
                ProjectElement(doc).SetEntity(entity);
            });
        }
        #endregion

        #region Element-id fields
        /// <summary>
        /// Reads a field that holds an element id value. Older layouts store it as int, newer ones as
        /// long, and some (the Pipeline asset id) as an element id; each is returned as long.
        /// </summary>
        public static long GetFieldValueRelatedToElementId(IEntityDao entity, string fieldName)
        {
            Field field = ((Entity)entity.WrappedObject).Schema.GetField(fieldName);
            if (field != null && field.ValueType == typeof(ElementId)) return entity.Get<ElementId>(fieldName).Value;
            return field != null && field.ValueType == typeof(int) ? entity.Get<int>(fieldName) : entity.Get<long>(fieldName);
        }

        public static long GetFieldValueRelatedToElementId(IEntityDao entity, FieldDto field)
        {
            if (field.FieldType == typeof(ElementId)) return entity.Get<ElementId>(field).Value;
            return field.FieldType == typeof(int) ? entity.Get<int>(field) : entity.Get<long>(field);
        }
        #endregion

        #region Project files and tools
        /// <summary>
        /// Makes the project's garberen.xml ready for a command: the project must have been saved
        /// (else the user is told and false returned); a missing file is created, and the shared
        /// data access is bound to it. An unreadable file is reported and gives false.
        /// </summary>
        public static bool InitializeProject(Document doc, string garbeRenFile)
        {
            Logger.LogDebug($"{nameof(SettingTools)}.{nameof(InitializeProject)}");
            if (string.IsNullOrEmpty(garbeRenFile))
            {
                TaskDialog.Show("GarbeRen", "The project has no GarbeRen settings file yet. Save the project and try again.");
                return false;
            }
            try
            {
                GarbeRenXml.CreateNewFileIfDontExist(garbeRenFile);
                if (GarbeRenXml.garbeRenXmlStateService != null)
                    GarbeRenXml.garbeRenXmlStateService.InitializeGarbeRenXmlDataAccess(garbeRenFile);
                GarbeRenXml.GetXdoc(garbeRenFile);
                return true;
            }
            catch (Exception ex)
            {
                Logger.HandleXmlFileError(garbeRenFile, "read", ex);
                return false;
            }
        }

        /// <summary>Whether saves of garberen.xml skip the backup copy (AutodeskDocs setting).</summary>
        public static bool GetOptionDisableBackupGarberenXML(string lspecFile)
        {
            return GarbeRenXml.GetAutodeskDocsDisableBackupGarberenXMLSettings(lspecFile);
        }

        /// <summary>
        /// Whether the Xray tooling (the PCON.Revit add-in) is loaded in this Revit session.
        /// </summary>
        public static bool IsXrayInstalled()
        {
            return AppDomain.CurrentDomain.GetAssemblies().Any(a => string.Equals(a.GetName().Name, "PCON.Revit", StringComparison.Ordinal));
        }
        #endregion

        #region Whether a command can work on the document
        /// <summary>
        /// {true, ""}, or {false, message}: a cloud model needs the workspace folder (machine
        /// setting) and its project folder (project setting) to find its garberen.xml.
        /// </summary>
        public static object[] IsGarbeRenAvailableForCloudModel(Document doc)
        {
            if (doc.IsModelInCloud &&
                (string.IsNullOrEmpty(GetAppSetting(GarbeRenDefaults.workspaceField)) ||
                 string.IsNullOrEmpty(GetGeneralProjectSetting(doc, SchemaProvider.GarbeRenProjectFolderSchema(), false))))
                return new object[] { false, "The cloud model settings are not set. Set the workspace and project folders in the Cloud Model Settings and try again." };
            return new object[] { true, "" };
        }

        /// <summary>
        /// {true, ""}, or {false, message} for a family document, a cloud model without its
        /// settings, or a project that has not been saved.
        /// </summary>
        public static object[] IsGarbeRenAvailable(Document doc)
        {
            if (doc.IsFamilyDocument)
                return new object[] { false, "GarbeRen works on projects, not on families." };
            object[] cloud = IsGarbeRenAvailableForCloudModel(doc);
            if (false.Equals(cloud[0])) return cloud;
            if (string.IsNullOrEmpty(GarbeRenDefaults.GetGarbeRenXML(doc)))
                return new object[] { false, "The project has no GarbeRen settings file yet. Save the project and try again." };
            return new object[] { true, "" };
        }

        /// <summary>IsGarbeRenAvailable, and the project's garberen.xml must exist.</summary>
        public static object[] IsSolveAvailable(Document doc, string lspecFile)
        {
            object[] available = IsGarbeRenAvailable(doc);
            if (false.Equals(available[0])) return available;
            if (!File.Exists(lspecFile))
                return new object[] { false, "No GarbeRen settings file (garberen.xml) was found for this project." };
            return new object[] { true, "" };
        }
        #endregion
    }
}
