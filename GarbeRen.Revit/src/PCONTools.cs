/*
 * Connects a Revit document to PCON pipeline data and the GarbeRen option XML. Two methods reach
 * into the PCON.Revit assembly already loaded in the AppDomain: they find types by full name, call
 * members through reflection and check each result before using it. The pipeline asset getters
 * read named fields from the pipeline asset schema entity that GetPipelineInfoEntity returns, so
 * that entity is fetched first and then passed in. SyncPipelineOptions takes the options checked
 * in a dialog and validates their names and codes. It adds new options to the XML at the given
 * path, or aligns existing ones by renaming their codes across the XML and the Revit project.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Plumbing;

using GarbeRen.Common;
using static GarbeRen.Common.GarbeRenXml;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Models;
using PCON.Revit.API.ScanningEngine;
using PCON.Revit.DeltaComparison;
using PCON.Revit.External_Event_Handlers;
using ZENRERO.Pipeline.SharedLib;

using static GarbeRen.DataIsolation.Fields.FieldFactory;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Stateless static helpers; every method starts by writing a debug log entry naming itself.
    /// </summary>
    public static class PCONTools
    {
        /// <summary>
        /// Finds the assembly named exactly "PCON.Revit", resolves its ElementCollector type and
        /// calls the public static DetermineOptionSetsToResolve with (garberenPath, activeDocument,
        /// ""). The result must be an IList&lt;OptSet&gt;. Each failed step throws its own
        /// exception type, which the catch logs and rethrows unchanged.
        /// </summary>
        public static IList<OptSet> InvokeDetermineOptionSetsToResolve(
            string garberenPath,
            Document activeDocument
        )
        {
            Logger.LogDebug($"{nameof(PCONTools)}.{nameof(InvokeDetermineOptionSetsToResolve)}", null);
            try
            {
                // Matching is ordinal on the simple assembly name, so case must match exactly, and
                // the first match wins if several are loaded. Nothing is loaded here; PCON must
                // already be present.
                var assemblies = AppDomain.CurrentDomain.GetAssemblies();
                var pconAssembly = assemblies
                    .FirstOrDefault(a =>
                        string.Equals(
                            a.GetName().Name,
                            "PCON.Revit",
                            System.StringComparison.Ordinal
                        )
                    );
                if (pconAssembly == null)
                {
                    throw new InvalidOperationException(
                        "PCON.Revit assembly is not loaded in the current AppDomain."
                    );
                }

                var elementCollectorType = pconAssembly.GetType(
                    "PCON.Revit.API.ScanningEngine.ElementCollector"
                );
                if (elementCollectorType == null)
                {
                    throw new TypeLoadException(
                        "ElementCollector type not found in PCON.Revit assembly."
                    );
                }

                // Lookup is by name only. If the type has more than one public static overload
                // with this name, reflection throws AmbiguousMatchException.
                var methodInfo = elementCollectorType.GetMethod(
                    "DetermineOptionSetsToResolve",
                    System.Reflection.BindingFlags.Public
                        | System.Reflection.BindingFlags.Static
                );
                if (methodInfo == null)
                {
                    throw new MissingMethodException(
                        "DetermineOptionSetsToResolve method not found in ElementCollector."
                    );
                }

                // Arguments are positional, so the target must take three parameters in this
                // order. Exceptions raised inside the target arrive wrapped in
                // TargetInvocationException.
                var resultObj = methodInfo.Invoke(
                    null,
                    new object[] { garberenPath, activeDocument, "" }
                );

                // The `as` conversion turns both a null return and a return of any other type into
                // the same InvalidCastException.
                var resultList = resultObj as IList<OptSet>;
                if (resultList == null)
                {
                    throw new InvalidCastException(
                        "The result from DetermineOptionSetsToResolve could not be cast to IList(Of OptSet)."
                    );
                }
                return resultList;
            }
            catch (Exception ex)
            {
                // The bare `throw` keeps the original stack trace after the warning is logged.
                Logger.LogWarning(ex);
                throw;
            }
        }

        /// <summary>
        /// The result depends only on SettingTools.IsXrayInstalled. Any exception thrown inside the
        /// try is logged and reported as false, so callers see "not installed" rather than an
        /// error.
        /// </summary>
        public static bool CheckIfPCONInstalled(Document doc)
        {
            Logger.LogDebug($"{nameof(PCONTools)}.{nameof(CheckIfPCONInstalled)}", null);

            var fec = new FilteredElementCollector(doc);
            fec.OfCategory(BuiltInCategory.OST_ProjectInformation);
            Element element = fec.ElementAtOrDefault(0);
            try
            {
                var settingToolsIsXrayInstalledNum = SettingTools.IsXrayInstalled();

                if (settingToolsIsXrayInstalledNum)
                    return true;
                else
                    return false;
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
                return false;
            }
        }

        /// <summary>
        /// Takes the first Project Information element from the document, wraps it through
        /// ElementDaoFactory and returns its entity for the pipeline asset schema.
        /// ElementAtOrDefault yields null when the collector finds nothing, and that null goes
        /// straight to the factory.
        /// </summary>
        public static IEntityDao GetPipelineInfoEntity(Document doc)
        {
            Logger.LogDebug($"{nameof(PCONTools)}.{nameof(GetPipelineInfoEntity)}", null);

            //Finding the required Schema
            var fec = new FilteredElementCollector(doc);
            // OfCategory narrows the collector; assigning the result back keeps working with that
            // same filtered collector.
            fec = fec.OfCategory(BuiltInCategory.OST_ProjectInformation);

            Element element = fec.ElementAtOrDefault(0);

            var eDao = ElementDaoFactory.Create(element);

            return eDao.GetEntity(SchemaProvider.PipelineAssetSchema());
        }

        /// <summary>
        /// Reads the PipelineAssetID field of the given entity as a long, via SettingTools; the
        /// entity is expected to come from GetPipelineInfoEntity.
        /// </summary>
        public static long GetPipelineAssetId(IEntityDao pinfo)
        {
            Logger.LogDebug($"{nameof(PCONTools)}.{nameof(GetPipelineAssetId)}", null);

            return SettingTools.GetFieldValueRelatedToElementId(
                pinfo,
                CreateField(SchemaProvider.PipelineAssetSchema(), "PipelineAssetID")
            );
        }

        /// <summary>
        /// This getter and the two below build a field for the pipeline asset schema by its exact
        /// field name and read it as a string. The string names must match the schema's field
        /// names.
        /// </summary>
        public static string? GetPipelineAssetCode(IEntityDao pinfo)
        {
            Logger.LogDebug($"{nameof(PCONTools)}.{nameof(GetPipelineAssetCode)}", null);

            return pinfo.Get<string>(
                CreateField(SchemaProvider.PipelineAssetSchema(), "PipelineAssetCode")
            );
        }

        public static string? GetPipelineAssetName(IEntityDao pinfo)
        {
            Logger.LogDebug($"{nameof(PCONTools)}.{nameof(GetPipelineAssetName)}", null);

            return pinfo.Get<string>(
                CreateField(SchemaProvider.PipelineAssetSchema(), "PipelineAssetName")
            );
        }

        public static string? GetPipelineAssetType(IEntityDao pinfo)
        {
            Logger.LogDebug($"{nameof(PCONTools)}.{nameof(GetPipelineAssetType)}", null);

            return pinfo.Get<string>(
                CreateField(SchemaProvider.PipelineAssetSchema(), "PipelineAssetType")
            );
        }

        /// <summary>
        /// Uses a fresh ElementCollector each call and passes the id as its decimal string, so 42
        /// becomes "42".
        /// </summary>
        public static ObservableCollection<SharedStructuralHouseOption> GetPipelineOpts(
            long PipelineAssetId
        )
        {
            Logger.LogDebug($"{nameof(PCONTools)}.{nameof(GetPipelineOpts)}", null);
            ElementCollector ec = new();
            return ec.GetPipelineHouseOptions(PipelineAssetId.ToString());
        }

        /// <summary>
        /// Shows the selection dialog modally. Any result other than true, including false or null,
        /// returns before the XML is touched. FindRule and ReplaceRule are received by value but
        /// passed by ref below, so an alignment's updates carry over to later iterations without
        /// reaching the caller.
        /// </summary>
        public static void SyncPipelineOptions(
            Views.PipelineOptionSyncSelection v,
            ObservableCollection<OptGroup> OptGroups,
            String path,
            string FindRule,
            string ReplaceRule,
            Autodesk.Revit.UI.UIApplication app,
            ref Document _doc
        )
        {
            Logger.LogDebug($"{nameof(PCONTools)}.{nameof(SyncPipelineOptions)}", null);
            if (v.ShowDialog() != true)
                return;

            var InvalidPipelineOptsName = new ObservableCollection<PipelineOptionModel>();
            var InvalidPipelineOptsCode = new ObservableCollection<PipelineOptionModel>();
            // XML data access for path is set up before any AddOptSel, EditOptSel or AddOptGroup
            // call in the loop.
            garbeRenXmlStateService.InitializeGarbeRenXmlDataAccess(path);

            // ToList snapshots the checked models before any of them are processed.
            foreach (var pom in v.PipelineOptModels.Where(pom => pom.PipelineStructuralOptionModel.IsChecked).ToList())
            {
                // The option's Description is validated as its name and its Name as its code, both
                // with IsValidName and a false second argument.
                var isNameValid = Common.Tools.IsValidName(pom.PipelineStructuralOptionModel.PipelineOpt.Description, false);
                var isCodeValid = Common.Tools.IsValidName(pom.PipelineStructuralOptionModel.PipelineOpt.Name, false);

                // A code containing any space is rejected even if IsValidName accepts it, so "P 1"
                // fails.
                if (pom.PipelineStructuralOptionModel.PipelineOpt.Name.Contains(" "))
                    isCodeValid = false;

                if (!isNameValid)
                    InvalidPipelineOptsName.Add(pom);

                if (!isCodeValid)
                    InvalidPipelineOptsCode.Add(pom);

                //Hold off on adding/aligning if there are still invalid names
                if (!isNameValid || !isCodeValid)
                    continue;

                ProcessPipelineOptionModel(
                    pom,
                    OptGroups,
                    path,
                    ref FindRule,
                    ref ReplaceRule,
                    app,
                    ref _doc
                );
            }

            // All invalid options are reported together after the loop in one dialog, and a model
            // can appear in both lists.
            if (InvalidPipelineOptsName.Count > 0 || InvalidPipelineOptsCode.Count > 0)
            {
                var f = new Views.PipelineOptionDisplayInvalid();
                f.InvalidNames = InvalidPipelineOptsName;
                f.InvalidCodes = InvalidPipelineOptsCode;
                f.ShowDialog();
            }
        }

        /// <summary>
        /// Picks "Pipeline Elevations" for elevation options, otherwise "Pipeline", and matches the
        /// group name ordinally. A missing group is written to the XML and also added to the
        /// in-memory collection, so later options in the same sync reuse it instead of creating it
        /// again.
        /// </summary>
        private static OptGroup GetOrCreatePipelineOptGroup(
            ObservableCollection<OptGroup> OptGroups,
            bool isElevation,
            string path
        )
        {
            Logger.LogDebug($"{nameof(PCONTools)}.{nameof(GetOrCreatePipelineOptGroup)}", null);
            var targetName = isElevation ? "Pipeline Elevations" : "Pipeline";
            var ogPipe = OptGroups.FirstOrDefault(og => string.Equals(og.Name, targetName, System.StringComparison.Ordinal));

            if (ogPipe == null)
            {
                ogPipe = new OptGroup(false) { Name = targetName };
                GarbeRen.Common.GarbeRenXml.AddOptGroup(path, ogPipe);
                OptGroups.Add(ogPipe);
            }

            return ogPipe;
        }

        /// <summary>
        /// A model that is neither existing nor unaligned becomes a new OptSel. An unaligned model
        /// with a selected OptSel is aligned to it. An existing aligned model, or an unaligned one
        /// with no selection, is left untouched.
        /// </summary>
        private static void ProcessPipelineOptionModel(
            PipelineOptionModel pom,
            ObservableCollection<OptGroup> OptGroups,
            String path,
            ref String FindRule,
            ref String ReplaceRule,
            Autodesk.Revit.UI.UIApplication app,
            ref Document _doc
        )
        {
            Logger.LogDebug($"{nameof(PCONTools)}.{nameof(ProcessPipelineOptionModel)}", null);
            if (!pom.IsExisting && !pom.IsUnaligned)
            {
                // The code comes from the structural option model's Name and the abbreviation from
                // the option model.
                OptSel os = new OptSel(false);
                os.Code = pom.PipelineStructuralOptionModel.Name;
                os.Abbr = pom.Abbreviation;
                // The display name falls back to the code when Description is empty, so
                // Description "" with Name "PX" gives Name "PX".
                if (pom.PipelineStructuralOptionModel.PipelineOpt.Description != "")
                    os.Name = pom.PipelineStructuralOptionModel.PipelineOpt.Description;
                else
                    os.Name = pom.PipelineStructuralOptionModel.Name;
                // A group chosen explicitly on the model wins; otherwise the default group is
                // chosen by the option's Elevation flag.
                if (pom.SelOptionGroup != null)
                    os.OptGroup = pom.SelOptionGroup;
                else
                {
                    OptGroup ogH = GetOrCreatePipelineOptGroup(
                        OptGroups,
                        pom.PipelineStructuralOptionModel.PipelineOpt.Elevation,
                        path
                    );

                    os.OptGroup = ogH;
                }

                GarbeRen.Common.GarbeRenXml.AddOptSel(path, os);
            }
            else
            {
                // Alignment Flow
                if (pom.IsUnaligned && pom.SelOptSel != null)
                {
                    // The copy keeps the old values before pom.SelOptSel is edited in place.
                    // Without it, EditOptSel and the find-replace calls could not see the old code
                    // next to the new one.
                    OptSel copySelOptSel = new OptSel(
                        pom.SelOptSel.Code,
                        pom.SelOptSel.Name,
                        pom.SelOptSel.Rule,
                        pom.SelOptSel.Abbr,
                        pom.SelOptSel.IsDefault,
                        pom.SelOptSel.OptGroup,
                        false,
                        ""
                    );

                    // FindRule holds the old code and ReplaceRule the new one. Through ref, they
                    // overwrite the caller's locals.
                    FindRule = pom.SelOptSel.Code;
                    ReplaceRule = pom.PipelineStructuralOptionModel.PipelineOpt.Name;

                    //Editing
                    pom.SelOptSel.Code = pom.PipelineStructuralOptionModel.PipelineOpt.Name;
                    // Unlike the new-option branch, the name is taken from Description without a
                    // fallback when it is empty.
                    pom.SelOptSel.Name = pom.PipelineStructuralOptionModel.PipelineOpt.Description;
                    pom.SelOptSel.Abbr = pom.Abbreviation;

                    // Order matters: the OptSel itself is updated first. Then references to the
                    // old code are rewritten in option sets, OptSel rules and option packages in
                    // the XML, and finally throughout the project's rules through ProjectTools.
                    GarbeRen.Common.GarbeRenXml.EditOptSel(path, copySelOptSel, pom.SelOptSel);

                    //If editing a code and if code referred in Option Set rules, replace with new code name
                    GarbeRen.Common.GarbeRenXml.FindReplaceOptSet(path, copySelOptSel, pom.SelOptSel);

                    GarbeRen.Common.GarbeRenXml.FindReplaceOptSelRules(path, copySelOptSel, pom.SelOptSel);

                    GarbeRen.Common.GarbeRenXml.FindReplaceOptPackage(path, copySelOptSel, pom.SelOptSel);

                    //Replace code name with new code name in entire rvt
                    ProjectTools.FindReplaceOptionRules(app, FindRule, ReplaceRule);
                }
            }
        }

        /// <summary>
        /// Works through reflection on PCON.Revit. Two static DeltaComparisonHandler checks decide
        /// whether the option set's code and name go into the file name. That name is then wrapped
        /// as "{solveFileName}-{fileName}.xml", for example "Solve" and "A1" give "Solve-A1.xml".
        /// Finally it is resolved against path by GetFullNameOfComparisonExportFile.
        /// </summary>
        public static String GetFullNameOfExportXrayFile(
            Document doc,
            OptSet ost,
            String path,
            String solveFileName
        )
        {
            Logger.LogDebug($"{nameof(PCONTools)}.{nameof(GetFullNameOfExportXrayFile)}", null);

            try
            {
                var assemblies = AppDomain.CurrentDomain.GetAssemblies();
                var pconAssembly = assemblies
                    .FirstOrDefault(a =>
                        string.Equals(
                            a.GetName().Name,
                            "PCON.Revit",
                            System.StringComparison.Ordinal
                        )
                    );

                if (pconAssembly == null)
                    throw new InvalidOperationException(
                        "PCON.Revit assembly is not loaded in the current AppDomain."
                    );

                // Instantiate ComparisonExportServices
                var exportServicesType = pconAssembly.GetType(
                    "PCON.Revit.DeltaComparison.ComparisonExportServices"
                );
                if (exportServicesType == null)
                    throw new TypeLoadException(
                        "ComparisonExportServices type not found in PCON.Revit assembly."
                    );

                // Activator.CreateInstance needs an accessible parameterless constructor, and this
                // single instance serves both instance-method calls below.
                var exportServicesInstance = Activator.CreateInstance(exportServicesType);

                var deltaHandlerType = pconAssembly.GetType(
                    "PCON.Revit.External_Event_Handlers.DeltaComparisonHandler"
                );
                if (deltaHandlerType == null)
                    throw new TypeLoadException(
                        "DeltaComparisonHandler type not found in PCON.Revit assembly."
                    );

                var method1 = deltaHandlerType.GetMethod(
                    "GetOptionSetCodeIsChecked",
                    System.Reflection.BindingFlags.Public
                        | System.Reflection.BindingFlags.Static
                );
                var method2 = deltaHandlerType.GetMethod(
                    "GetOptionSetNameIsChecked",
                    System.Reflection.BindingFlags.Public
                        | System.Reflection.BindingFlags.Static
                );
                if (method1 == null || method2 == null)
                    throw new MissingMethodException(
                        "GetOptionSetCodeIsChecked or GetOptionSetNameIsChecked method not found in DeltaComparisonHandler."
                    );

                // The (bool) cast unboxes the result, so a null return would throw
                // NullReferenceException here rather than the InvalidCastException used elsewhere.
                var codeFinal = (bool)method1.Invoke(null, new object[] { doc });
                var nameFinal = (bool)method2.Invoke(null, new object[] { doc });

                var optCodeTmp = ost.Code;
                var optNameTmp = ost.Name;

                // This call takes four arguments in the order code, name, code flag, name flag.
                var getFileNameMethod = exportServicesType.GetMethod(
                    "GetFileNameBasedOnFileNamingOption",
                    System.Reflection.BindingFlags.Public
                        | System.Reflection.BindingFlags.Instance
                );
                if (getFileNameMethod == null)
                    throw new MissingMethodException(
                        "GetFileNameBasedOnFileNamingOption method not found in ComparisonExportServices."
                    );

                var fileNameObj = getFileNameMethod.Invoke(
                    exportServicesInstance,
                    new object[] { optCodeTmp, optNameTmp, codeFinal, nameFinal }
                );
                var fileName = fileNameObj as string;
                if (fileName == null)
                    throw new InvalidCastException(
                        "The result from GetFileNameBasedOnFileNamingOption could not be cast to String."
                    );

                var fullFileName = $"{solveFileName}-{fileName}.xml";

                // Unlike the other lookups, this one selects the overload with exactly three
                // string parameters, so other overloads with the same name cannot make it
                // ambiguous.
                var getFullNameMethod = exportServicesType.GetMethod(
                    "GetFullNameOfComparisonExportFile",
                    System.Reflection.BindingFlags.Public
                        | System.Reflection.BindingFlags.Instance,
                    null,
                    new[] { typeof(string), typeof(string), typeof(string) },
                    null
                );
                if (getFullNameMethod == null)
                    throw new MissingMethodException(
                        "GetFullNameOfComparisonExportFile method not found in ComparisonExportServices."
                    );

                // Arguments go in the order folder path, composed file name with extension, then
                // the bare file name.
                var objResponse = getFullNameMethod.Invoke(
                    exportServicesInstance,
                    new object[] { path, fullFileName, fileName }
                );
                var response = objResponse as string;
                if (response == null)
                    throw new InvalidCastException(
                        "The result from GetFullNameOfComparisonExportFile could not be cast to String."
                    );

                return response;
            }
            catch (Exception ex)
            {
                // Failures are logged and rethrown as they are, so callers get the specific
                // exception raised above.
                Logger.LogWarning(ex);
                throw;
            }
        }
    }
}
