/*
 * Connects GarbeRen's option data with the PCON add-in and with the pipeline asset data stored in
 * a Revit document. Some members reach into the loaded PCON.Revit assembly by reflection: they
 * find types and methods by name and throw, after logging, when any is absent. Others use PCON's
 * shared types directly. Pipeline asset fields are read from the entity on the project information
 * element. SyncPipelineOptions validates the options the user checks in a dialog, then either adds
 * each as a new option to the spec file at the given path or rewrites an unaligned existing option
 * and carries its code change through sets, rules, packages and the project.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Security.Cryptography;
using System.Security.Principal;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Xml.Serialization;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;
using Microsoft.VisualBasic.CompilerServices;
using PCON.Pipeline.SharedLib;
using PCON.Revit.API.ScanningEngine;
using PCON.Revit.DB.Families;

namespace GarbeRen.Revit
{
    [StandardModule]
    public sealed class PCONTools
    {
        /// <summary>
        /// Calls the public static ElementCollector.DetermineOptionSetsToResolve inside PCON.Revit
        /// through reflection, passing the path, the document and an empty string as the third
        /// argument. Every failure is logged and rethrown to the caller.
        /// </summary>
        public static IList<OptSet> InvokeDetermineOptionSetsToResolve(string garberenPath, Document activeDocument)
        {
            Logger.LogDebug($"{nameof(PCONTools)}.{nameof(InvokeDetermineOptionSetsToResolve)}");
            try
            {
                var assemblies = AppDomain.CurrentDomain.GetAssemblies();
                // The assembly is matched by its simple name, exactly and case-sensitively, so
                // only an assembly named "PCON.Revit" qualifies.
                var pconAssembly = assemblies.FirstOrDefault(a => string.Equals(a.GetName().Name, "PCON.Revit", StringComparison.Ordinal));
                if (pconAssembly == null)
                {
                    throw new InvalidOperationException("PCON.Revit assembly is not loaded in the current AppDomain.");
                }

                var elementCollectorType = pconAssembly.GetType("PCON.Revit.API.ScanningEngine.ElementCollector");
                if (elementCollectorType == null)
                {
                    throw new TypeLoadException("ElementCollector type not found in PCON.Revit assembly.");
                }

                var method = elementCollectorType.GetMethod("DetermineOptionSetsToResolve", BindingFlags.Public | BindingFlags.Static);
                if (method == null)
                {
                    throw new MissingMethodException("DetermineOptionSetsToResolve method not found in ElementCollector.");
                }

                // The method is static, so the target is null. The argument array must match the
                // method's parameters in count and type, or Invoke throws.
                object result = method.Invoke(null, new object[] { garberenPath, activeDocument, "" });
                // Anything other than an IList<OptSet>, including null, is treated as a failure
                // rather than returned.
                if (result is not IList<OptSet> optSets)
                {
                    throw new InvalidCastException("The result from DetermineOptionSetsToResolve could not be cast to IList(Of OptSet).");
                }

                return optSets;
            }
            catch (Exception exception)
            {
                // The exception is recorded as the Visual Basic project error and is not cleared
                // here. The bare throw keeps the original stack trace.
                ProjectData.SetProjectError(exception);
                var ex = exception;
                Logger.LogWarning(ex);
                throw;
            }
        }

        /// <summary>
        /// The result comes from SettingTools.IsXrayInstalled alone. If that call throws, the
        /// exception is logged, the project error is cleared and false is returned, so callers
        /// never see the exception.
        /// </summary>
        public static bool CheckIfPCONInstalled(Document doc)
        {
            Logger.LogDebug($"{nameof(PCONTools)}.{nameof(CheckIfPCONInstalled)}");
            FilteredElementCollector collector = new FilteredElementCollector(doc);
            collector.OfCategory(BuiltInCategory.OST_ProjectInformation);
            Element elTmp = collector.ElementAtOrDefault(0);
            try
            {
                bool isXrayInstalled = SettingTools.IsXrayInstalled();
                if (isXrayInstalled)
                {
                    return true;
                }
                else
                {
                    return false;
                }
            }
            catch (Exception exception)
            {
                ProjectData.SetProjectError(exception);
                var ex = exception;
                Logger.LogWarning(ex);
                var result = false;
                ProjectData.ClearProjectError();
                return result;
            }
        }
        /// <summary>
        /// Takes the first project information element, or null when the collector finds none,
        /// wraps it in an element DAO and returns its entity for the pipeline asset schema. The
        /// getters below read from this entity.
        /// </summary>
        public static IEntityDao GetPipelineInfoEntity(Document doc)
        {
            Logger.LogDebug($"{nameof(PCONTools)}.{nameof(GetPipelineInfoEntity)}");
            FilteredElementCollector collector = new FilteredElementCollector(doc);
            collector.OfCategory(BuiltInCategory.OST_ProjectInformation);
            Element elTmp = collector.ElementAtOrDefault(0);
            IElementDao elemDao = ElementDaoFactory.Create(elTmp);
            IEntityDao pinfo = elemDao.GetEntity(SchemaProvider.PipelineAssetSchema());
            return pinfo;
        }
        /// <summary>
        /// Unlike the string getters below, the ID is read through
        /// SettingTools.GetFieldValueRelatedToElementId rather than a plain Get, and comes back as
        /// a long.
        /// </summary>
        public static long GetPipelineAssetId(IEntityDao pinfo)
        {
            Logger.LogDebug($"{nameof(PCONTools)}.{nameof(GetPipelineAssetId)}");
            long aId = SettingTools.GetFieldValueRelatedToElementId(pinfo, FieldFactory.CreateField(SchemaProvider.PipelineAssetSchema(), "PipelineAssetID"));
            return aId;
        }
        /// <summary>
        /// The field names passed to FieldFactory must match the field names in the pipeline asset
        /// schema exactly.
        /// </summary>
        public static string GetPipelineAssetCode(IEntityDao pinfo)
        {
            Logger.LogDebug($"{nameof(PCONTools)}.{nameof(GetPipelineAssetCode)}");
            string aCode = pinfo.Get<string>(FieldFactory.CreateField(SchemaProvider.PipelineAssetSchema(), "PipelineAssetCode"));
            return aCode;
        }
        public static string GetPipelineAssetName(IEntityDao pinfo)
        {
            Logger.LogDebug($"{nameof(PCONTools)}.{nameof(GetPipelineAssetName)}");
            string aName = pinfo.Get<string>(FieldFactory.CreateField(SchemaProvider.PipelineAssetSchema(), "PipelineAssetName"));
            return aName;
        }
        public static string GetPipelineAssetType(IEntityDao pinfo)
        {
            Logger.LogDebug($"{nameof(PCONTools)}.{nameof(GetPipelineAssetType)}");
            string aType = pinfo.Get<string>(FieldFactory.CreateField(SchemaProvider.PipelineAssetSchema(), "PipelineAssetType"));
            return aType;
        }

        /// <summary>
        /// The ID is turned into its decimal text, so 1234 becomes "1234", before a new PCON
        /// ElementCollector is asked for the house options.
        /// </summary>
        public static ObservableCollection<SharedStructuralHouseOption> GetPipelineOpts(long PipelineAssetId)
        {
            Logger.LogDebug($"{nameof(PCONTools)}.{nameof(GetPipelineOpts)}");
            ElementCollector ec = new();
            ObservableCollection<SharedStructuralHouseOption> ssho = ec.GetPipelineHouseOptions(PipelineAssetId.ToString());
            return ssho;
        }
        public static void SyncPipelineOptions(PipelineOptionSyncSelection v, ObservableCollection<OptGroup> OptGroups, string path, string FindRule, string ReplaceRule, UIApplication app, ref Document _doc)
        {
            Logger.LogDebug($"{nameof(PCONTools)}.{nameof(SyncPipelineOptions)}");
            var dialogResult = v.ShowDialog();
            // Only an explicit false from the dialog stops the sync. A false result makes
            // notAccepted true. A true or null result makes it false or null, and
            // GetValueOrDefault turns either into false, so the sync goes on.
            var notAccepted = !dialogResult.HasValue ? new bool?() : new bool?(!dialogResult.GetValueOrDefault());
            if (!notAccepted.GetValueOrDefault())
            {
                var invalidNames = new ObservableCollection<PipelineOptionModel>();
                var invalidCodes = new ObservableCollection<PipelineOptionModel>();
                // The spec file's data access is initialised before any option is added or edited,
                // because every GarbeRenXml call below writes to this same path.
                GarbeRenXml.garbeRenXmlStateService.InitializeGarbeRenXmlDataAccess(path);
                var pipelineOptionModels = v.PipelineOptModels;
                // Only options the user checked are validated and processed. Unchecked options are
                // left untouched.
                var selectedPipelineOptionModels = pipelineOptionModels
                    .Where(pom => pom.PipelineStructuralOptionModel.IsChecked)
                    .ToList();
                foreach (var pipelineOptionModel in selectedPipelineOptionModels)
                {
                    bool validName = Common.Tools.IsValidName(pipelineOptionModel.PipelineStructuralOptionModel.PipelineOpt.Description);
                    // The code is checked on PipelineOpt.Name, and any space makes it invalid even
                    // when IsValidName accepts it. For example, "P 01" fails as a code.
                    bool validCode = Common.Tools.IsValidName(pipelineOptionModel.PipelineStructuralOptionModel.PipelineOpt.Name);
                    if (pipelineOptionModel.PipelineStructuralOptionModel.PipelineOpt.Name.Contains(" "))
                        validCode = false;
                    if (!validName)
                        invalidNames.Add(pipelineOptionModel);
                    if (!validCode)
                        invalidCodes.Add(pipelineOptionModel);
                    // An invalid option can land in both lists and is skipped, while the loop goes
                    // on. Valid options are written immediately, so they are saved even when
                    // others fail.
                    if (!validName || !validCode)
                        continue;
                // FindRule and ReplaceRule are this method's own by-value parameters. Changes the
                // callee makes through ref stay here and do not reach the caller.
                ProcessPipelineOptionModel(pipelineOptionModel, OptGroups, path, ref FindRule, ref ReplaceRule, app, ref _doc);
                }
                // The invalid-options dialog appears only after every valid option has been
                // written.
                if (invalidNames.Count > 0 || invalidCodes.Count > 0)
                {
                    var displayInvalid = new PipelineOptionDisplayInvalid();
                    displayInvalid.InvalidNames = invalidNames;
                    displayInvalid.InvalidCodes = invalidCodes;
                    displayInvalid.ShowDialog();
                }
            }
        }
        /// <summary>
        /// Picks "Pipeline Elevations" for elevation options and "Pipeline" otherwise, matched by
        /// exact name. A missing group is written to the spec file and then added to the in-memory
        /// collection, so later options in the same sync find it instead of creating a duplicate.
        /// </summary>
        private static OptGroup GetOrCreatePipelineOptGroup(ObservableCollection<OptGroup> OptGroups, bool isElevation, string path)
        {
            Logger.LogDebug($"{nameof(PCONTools)}.{nameof(GetOrCreatePipelineOptGroup)}");
            var groupName = isElevation ? "Pipeline Elevations" : "Pipeline";
            var group = OptGroups.FirstOrDefault(og => og.Name == groupName);
            if (group == null)
            {
                group = new OptGroup(false) { Name = groupName };
                GarbeRenXml.AddOptGroup(path, group);
                OptGroups.Add(group);
            }
            return group;
        }
        /// <summary>
        /// Handles three cases. An option that is neither existing nor unaligned is added as new.
        /// An unaligned option with a selected OptSel is renamed to match the pipeline. Any other
        /// option, such as an existing aligned one or an unaligned one with no selection, is left
        /// unchanged.
        /// </summary>
        private static void ProcessPipelineOptionModel(PipelineOptionModel pom, ObservableCollection<OptGroup> OptGroups, string path, ref string FindRule, ref string ReplaceRule, UIApplication app, ref Document _doc)
        {
            Logger.LogDebug($"{nameof(PCONTools)}.{nameof(ProcessPipelineOptionModel)}");
            if (!pom.IsExisting && !pom.IsUnaligned)
            {
                var newPipelineOption = new OptSel(false);
                // The new option's code comes from the structural model's Name. Its display name
                // is the pipeline description, or that same Name when the description is null or
                // empty.
                newPipelineOption.Code = pom.PipelineStructuralOptionModel.Name;
                newPipelineOption.Abbr = pom.Abbreviation;
                if (!string.IsNullOrEmpty(pom.PipelineStructuralOptionModel.PipelineOpt.Description))
                    newPipelineOption.Name = pom.PipelineStructuralOptionModel.PipelineOpt.Description;
                else
                {
                    newPipelineOption.Name = pom.PipelineStructuralOptionModel.Name;
                }

                // A group the user picked wins. Otherwise the default pipeline group is found or
                // created.
                if (pom.SelOptionGroup != null)
                {
                    newPipelineOption.OptGroup = pom.SelOptionGroup;
                }
                else
                {
                    var optGroup = GetOrCreatePipelineOptGroup(OptGroups, pom.PipelineStructuralOptionModel.PipelineOpt.Elevation, path);
                    newPipelineOption.OptGroup = optGroup;
                }
                GarbeRenXml.AddOptSel(path, newPipelineOption);
            }
            else
            {
                if (pom.IsUnaligned && pom.SelOptSel != null)
                {
                    // Takes a snapshot of the option before SelOptSel is changed in place, because
                    // each edit and find-replace call below needs both the old and the new values.
                    var originalOptSel = new OptSel(pom.SelOptSel.Code,
                                                    pom.SelOptSel.Name,
                                                    pom.SelOptSel.Rule,
                                                    pom.SelOptSel.Abbr,
                                                    pom.SelOptSel.IsDefault, pom.SelOptSel.OptGroup,
                                                    false, "");
                    // FindRule holds the old code and ReplaceRule the new pipeline code, for the
                    // project-wide rule replacement at the end.
                    FindRule = pom.SelOptSel.Code;
                    ReplaceRule = pom.PipelineStructuralOptionModel.PipelineOpt.Name;
                    pom.SelOptSel.Code = pom.PipelineStructuralOptionModel.PipelineOpt.Name;
                    pom.SelOptSel.Name = pom.PipelineStructuralOptionModel.PipelineOpt.Description;
                    pom.SelOptSel.Abbr = pom.Abbreviation;
                    // First the option itself is edited in the spec file. Then references to the
                    // old option are replaced in option sets, selection rules and packages, and
                    // finally the rules in the project through the UI application.
                    GarbeRenXml.EditOptSel(path, originalOptSel, pom.SelOptSel);
                    GarbeRenXml.FindReplaceOptSet(path, originalOptSel, pom.SelOptSel);
                    GarbeRenXml.FindReplaceOptSelRules(path, originalOptSel, pom.SelOptSel);
                    GarbeRenXml.FindReplaceOptPackage(path, originalOptSel, pom.SelOptSel);
                    ProjectTools.FindReplaceOptionRules(app, FindRule, ReplaceRule);
                }
            }
        }
        /// <summary>
        /// Builds the full path of an export file through PCON.Revit by reflection.
        /// DeltaComparisonHandler decides from the document whether the option set code and name go
        /// into the file name. ComparisonExportServices then builds that name and the full path.
        /// Every failure is logged and rethrown.
        /// </summary>
        public static string GetFullNameOfExportXrayFile(Document doc, OptSet ost, string path, string solveFileName)
        {
            Logger.LogDebug($"{nameof(PCONTools)}.{nameof(GetFullNameOfExportXrayFile)}");
            try
            {
                var assemblies = AppDomain.CurrentDomain.GetAssemblies();
                var pconAssembly = assemblies.FirstOrDefault(a => string.Equals(a.GetName().Name, "PCON.Revit", StringComparison.Ordinal));
                if (pconAssembly == null)
                {
                    throw new InvalidOperationException("PCON.Revit assembly is not loaded in the current AppDomain.");
                }

                var exportType = pconAssembly.GetType("PCON.Revit.DeltaComparison.ComparisonExportServices");
                if (exportType == null)
                {
                    throw new TypeLoadException("ComparisonExportServices type not found in PCON.Revit assembly.");
                }
                // Activator.CreateInstance needs a public parameterless constructor on the export
                // service type. The same instance serves both instance calls below.
                object exportService = Activator.CreateInstance(exportType);
                var handlerType = pconAssembly.GetType("PCON.Revit.External_Event_Handlers.DeltaComparisonHandler");
                if (handlerType == null)
                {
                    throw new TypeLoadException("DeltaComparisonHandler type not found in PCON.Revit assembly.");
                }

                var getCodeMethod = handlerType.GetMethod("GetOptionSetCodeIsChecked", BindingFlags.Public | BindingFlags.Static);
                var getNameMethod = handlerType.GetMethod("GetOptionSetNameIsChecked", BindingFlags.Public | BindingFlags.Static);
                if (getCodeMethod == null || getNameMethod == null)
                {
                    throw new MissingMethodException("GetOptionSetCodeIsChecked or GetOptionSetNameIsChecked method not found in DeltaComparisonHandler.");
                }

                // Both flags are read from the document on each call. Conversions.ToBoolean turns
                // the boxed results into bool.
                bool optCode = Conversions.ToBoolean(getCodeMethod.Invoke(null, new object[] { doc }));
                bool optName = Conversions.ToBoolean(getNameMethod.Invoke(null, new object[] { doc }));

                string optSetCode = ost.Code;
                string optSetName = ost.Name;

                var fileNameMethod = exportType.GetMethod("GetFileNameBasedOnFileNamingOption", BindingFlags.Public | BindingFlags.Instance);
                if (fileNameMethod == null)
                {
                    throw new MissingMethodException("GetFileNameBasedOnFileNamingOption method not found in ComparisonExportServices.");
                }

                object fileNameResult = fileNameMethod.Invoke(exportService, new object[] { optSetCode, optSetName, optCode, optName });
                if (fileNameResult is not string optFileName)
                {
                    throw new InvalidCastException("The result from GetFileNameBasedOnFileNamingOption could not be cast to String.");
                }

                // A solve file name of "Solve" and an option file name of "A01" give
                // "Solve-A01.xml".
                string combinedFileName = $"{solveFileName}-{optFileName}.xml";

                // The overload is chosen by its three string parameters, so other overloads with
                // this name are not considered.
                var fullNameMethod = exportType.GetMethod("GetFullNameOfComparisonExportFile", BindingFlags.Public | BindingFlags.Instance, null, new Type[] { typeof(string), typeof(string), typeof(string) }, null);
                if (fullNameMethod == null)
                {
                    throw new MissingMethodException("GetFullNameOfComparisonExportFile method not found in ComparisonExportServices.");
                }

                // Passes the target folder, the combined file name and the option-based name, in
                // that order.
                object fullNameResult = fullNameMethod.Invoke(exportService, new object[] { path, combinedFileName, optFileName });
                if (fullNameResult is not string fullFileName)
                {
                    throw new InvalidCastException("The result from GetFullNameOfComparisonExportFile could not be cast to String.");
                }
                return fullFileName;
            }
            catch (Exception exception)
            {
                ProjectData.SetProjectError(exception);
                var ex = exception;
                Logger.LogWarning(ex);
                throw;
            }
        }
    }
}
