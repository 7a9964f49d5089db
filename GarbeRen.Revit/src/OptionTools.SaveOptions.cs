/*
 * Saves option settings onto Revit elements as Extensible Storage entities. Each Save method opens
 * its own transaction and removes any entity of its schema already on the target element or
 * elements through an element DAO. When there is something to save, it builds one sub-entity per
 * condition from a condition schema, puts them in a list field of the parent schema and attaches
 * the parent entity. Because the old entity is removed first, saving with no usable conditions
 * clears the stored option. The transform, scope box, auto-dim and workset methods catch
 * exceptions and report them through ErrorMsg, while the others let exceptions reach the caller.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit
{
    public static partial class OptionTools
    {
        /// <summary>
        /// Stores the transform conditions of one element. Unlike the other condition-based
        /// methods, it always writes a parent entity, with an empty "Conditions" list when
        /// opt.Conditions is empty. It also edits the passed conditions: coordinates are rounded
        /// and disabled rotate or mirror settings are cleared, so the caller's objects match what
        /// was saved.
        /// </summary>
        public static void SaveTransformOption(Document doc, TransformOpt opt, ref string ErrorMsg)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(SaveTransformOption)}");
            try
            {
                // An exception inside the using block skips Commit, and disposing an uncommitted
                // Revit transaction rolls it back, so the element keeps its previous entity
                // instead of being left without one.
                using (var t = new Transaction(doc, "Save Transform Option"))
                {
                    t.Start();
                    var elemSchema = SchemaProvider.TransformOptionSchema();
                    var condSchema = SchemaProvider.TransformOptionConditionSchema();
                    var elemDao = ElementDaoFactory.Create(opt.Elem);
                    // The old entity is removed before the new one is built, so the stored list
                    // holds only the current conditions, in list order.
                    if (elemDao.GetEntity(elemSchema).IsValid()) elemDao.DeleteEntity(elemSchema);
                    var optionsEntities = new List<Autodesk.Revit.DB.ExtensibleStorage.Entity>();

                    foreach (var cond in opt.Conditions)
                    {
                        var do_cond = EntityDao.EntityDaoFactory.CreateFromSchema(condSchema);
                        do_cond.Set<string>("Rule", cond.Rule.Trim());
                        do_cond.Set<bool>("Translate", cond.Translate);
                        // Offsets are written only when Translate is on; otherwise the X, Y and Z
                        // fields stay unset and the condition's values are not touched.
                        if (cond.Translate)
                        {
                            // Rounding writes back into the condition itself, so 12.3456789
                            // becomes 12.345679 both in storage and in the caller's object.
                            cond.X.UserInputTypeDouble = Math.Round(cond.X.UserInputTypeDouble, 6);
                            cond.Y.UserInputTypeDouble = Math.Round(cond.Y.UserInputTypeDouble, 6);
                            cond.Z.UserInputTypeDouble = Math.Round(cond.Z.UserInputTypeDouble, 6);
                            // Each rounded value goes through ConverterUnit with the document's
                            // display unit system and millimetres, and the result is stored tagged
                            // with the inches unit id from the ForgeTypeId mapper.
                            var to_in = MapperFactory.GetForgeTypeIdMapper().MapToDto(UnitTypeId.Inches);
                            do_cond.Set<double>("X", ConverterUnit.FromDisplayToInchesDouble(cond.X.UserInputTypeDouble, doc.DisplayUnitSystem, UnitTypeId.Millimeters), to_in);
                            do_cond.Set<double>("Y", ConverterUnit.FromDisplayToInchesDouble(cond.Y.UserInputTypeDouble, doc.DisplayUnitSystem, UnitTypeId.Millimeters), to_in);
                            do_cond.Set<double>("Z", ConverterUnit.FromDisplayToInchesDouble(cond.Z.UserInputTypeDouble, doc.DisplayUnitSystem, UnitTypeId.Millimeters), to_in);
                        }
                        do_cond.Set<bool>("Rotate", cond.Rotate);
                        if (cond.Rotate)
                        {
                            // A plane is stored only when it is non-null and still a valid Revit
                            // object; otherwise its field stays unset while Rotate is still stored
                            // as true.
                            if (cond.RotatePlane1 != null && cond.RotatePlane1.IsValidObject) do_cond.Set<ElementId>("RotatePlane1", cond.RotatePlane1.Id);
                            if (cond.RotatePlane2 != null && cond.RotatePlane2.IsValidObject) do_cond.Set<ElementId>("RotatePlane2", cond.RotatePlane2.Id);
                            var to_degree = MapperFactory.GetForgeTypeIdMapper().MapToDto(UnitTypeId.Degrees);
                            // The angle is stored as given and tagged with the degrees unit id;
                            // unlike the offsets, it is not rounded.
                            do_cond.Set<double>("RotateAngle", cond.RotateAngle, to_degree);
                        }
                        else
                        {
                            // With rotation off, the condition's planes, flag and angle are reset
                            // so old values are not shown or reused later.
                            cond.RotatePlane1 = null;
                            cond.RotatePlane2 = null;
                            cond.RotatePlanesSet = false;
                            cond.RotateAngle = 0;
                        }
                        do_cond.Set<bool>("Mirror", cond.Mirror);
                        // The plane id is stored only when mirroring is on and the plane is
                        // usable. In every other case the plane is cleared on the condition, so
                        // Mirror can be stored as true with no MirrorPlane field.
                        if (cond.Mirror && cond.MirrorPlane != null && cond.MirrorPlane.IsValidObject)
                        {
                            do_cond.Set<ElementId>("MirrorPlane", cond.MirrorPlane.Id);
                        }
                        else
                        {
                            cond.MirrorPlane = null;
                            cond.MirrorPlaneSet = false;
                        }
                        do_cond.Set<bool>("Copy", cond.Copy);

                        // The DAO wraps a storage Entity. The wrapped object is cast back, and a
                        // new Entity built from it is added to the list for the parent's list
                        // field.
                        var cond_entity = (Autodesk.Revit.DB.ExtensibleStorage.Entity)do_cond.WrappedObject;
                        optionsEntities.Add(new Autodesk.Revit.DB.ExtensibleStorage.Entity(cond_entity));
                    }

                    var doOptions = EntityDao.EntityDaoFactory.CreateFromSchema(elemSchema);
                    // All condition sub-entities go into the parent's "Conditions" list field, and
                    // the parent is attached to the element in one SetEntity call.
                    doOptions.Set<IList<Autodesk.Revit.DB.ExtensibleStorage.Entity>>("Conditions", optionsEntities);
                    elemDao.SetEntity(doOptions);

                    t.Commit();
                }
            }
            catch (Exception ex)
            {
                // The message is prefixed with "**ERROR**: " and returned through ErrorMsg; on
                // success ErrorMsg keeps whatever value the caller passed in.
                ErrorMsg = "**ERROR**: " + ex.Message;
                Logger.LogError("SaveTransformOption", ex);
            }
        }

        /// <summary>
        /// Writes the same link-file conditions onto every element in opt.Elems within one
        /// transaction. Nothing is caught here, so an exception reaches the caller, ErrorMsg is
        /// never set, and the uncommitted transaction rolls back on dispose.
        /// </summary>
        public static void SaveLinkedFileOption(Document doc, LinkedFileOpt opt, ref string ErrorMsg)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(SaveLinkedFileOption)}");
            using (var t = new Transaction(doc, "Save Linked File Option"))
            {
                t.Start();
                var elemSchema = SchemaProvider.LinkedFileOptionSchema();
                var condSchema = SchemaProvider.LinkedFileOptionConditionSchema();
                foreach (var e in opt.Elems)
                {
                    var elemDao = ElementDaoFactory.Create(e);
                    if (elemDao.GetEntity(elemSchema).IsValid()) elemDao.DeleteEntity(elemSchema);
                    // Only the first condition's Rule is checked. If the list is empty or that
                    // Rule is null or empty, the element is left with no entity, so saving in that
                    // state clears the option. Later conditions are written without this check.
                    if (opt.Conditions.Count > 0 && !string.IsNullOrEmpty(opt.Conditions[0].Rule))
                    {
                        // The list is rebuilt for each element, so each element gets its own
                        // sub-entities with identical values.
                        var optionsEntities = new List<Autodesk.Revit.DB.ExtensibleStorage.Entity>();
                        foreach (var cond in opt.Conditions)
                        {
                            var do_cond = EntityDao.EntityDaoFactory.CreateFromSchema(condSchema);
                            do_cond.Set<string>("Rule", cond.Rule.Trim());
                            // Both paths are stored as given, without trimming.
                            do_cond.Set<string>("FileAddress", cond.CurrentFilePath);
                            do_cond.Set<string>("NewFileAddress", cond.NewFilePath);

                            var cond_entity = (Autodesk.Revit.DB.ExtensibleStorage.Entity)do_cond.WrappedObject;
                            optionsEntities.Add(new Autodesk.Revit.DB.ExtensibleStorage.Entity(cond_entity));
                        }

                        var doOptions = EntityDao.EntityDaoFactory.CreateFromSchema(elemSchema);
                        doOptions.Set<IList<Autodesk.Revit.DB.ExtensibleStorage.Entity>>("Conditions", optionsEntities);
                        elemDao.SetEntity(doOptions);
                    }
                }

                // One commit covers all elements, so an exception on a later element also undoes
                // the writes made to earlier ones.
                t.Commit();
            }
        }

        /// <summary>
        /// Stores the scope box conditions and renames the scope box after its rules, both in one
        /// transaction. A rollback after an error therefore undoes the storage change and the
        /// rename together.
        /// </summary>
        public static void SaveScopeBoxOption(Document doc, ScopeBoxOpt opt, ref string ErrorMsg)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(SaveScopeBoxOption)}");
            try
            {
                using (var t = new Transaction(doc, "Save Scope Box Option"))
                {
                    t.Start();
                    var elemDao = ElementDaoFactory.Create(opt.ScopeBox);
                    // If there are no usable conditions, the method stops after this removal and
                    // the scope box keeps its current name.
                    if (elemDao.GetEntity(SchemaProvider.ScopeBoxOptionSchema()).IsValid()) elemDao.DeleteEntity(SchemaProvider.ScopeBoxOptionSchema());

                    if (opt.Conditions.Count > 0 && !string.IsNullOrEmpty(opt.Conditions[0].Rule))
                    {
                        string option_name = "";
                        var optionsEntities = new List<Autodesk.Revit.DB.ExtensibleStorage.Entity>();
                        foreach (var cond in opt.Conditions)
                        {
                            // option_name collects the trimmed rules in condition order and feeds
                            // the rename below.
                            if (string.IsNullOrEmpty(option_name)) option_name = cond.Rule.Trim(); else option_name += " OR " + cond.Rule.Trim();

                            var do_cond = EntityDao.EntityDaoFactory.CreateFromSchema(SchemaProvider.ScopeBoxOptionConditionSchema());
                            do_cond.Set<string>("Rule", cond.Rule.Trim());
                            // Each of the four planes is stored only when non-null and valid, and
                            // missing ones leave their fields unset. Unlike the transform method,
                            // the condition objects are not changed.
                            if (cond.FromPlane1 != null && cond.FromPlane1.IsValidObject) do_cond.Set<ElementId>("FromPlane1", cond.FromPlane1.Id);
                            if (cond.FromPlane2 != null && cond.FromPlane2.IsValidObject) do_cond.Set<ElementId>("FromPlane2", cond.FromPlane2.Id);
                            if (cond.ToPlane1 != null && cond.ToPlane1.IsValidObject) do_cond.Set<ElementId>("ToPlane1", cond.ToPlane1.Id);
                            if (cond.ToPlane2 != null && cond.ToPlane2.IsValidObject) do_cond.Set<ElementId>("ToPlane2", cond.ToPlane2.Id);

                            var cond_entity = (Autodesk.Revit.DB.ExtensibleStorage.Entity)do_cond.WrappedObject;
                            optionsEntities.Add(new Autodesk.Revit.DB.ExtensibleStorage.Entity(cond_entity));
                        }

                        var doOptions = EntityDao.EntityDaoFactory.CreateFromSchema(SchemaProvider.ScopeBoxOptionSchema());
                        doOptions.Set<IList<Autodesk.Revit.DB.ExtensibleStorage.Entity>>("Conditions", optionsEntities);
                        elemDao.SetEntity(doOptions);

                        // Collects every element in the scope box category of the document,
                        // including the one being saved.
                        var collector = new FilteredElementCollector(doc);
                        // The scope box being renamed is skipped, so a box that already carries
                        // the base name keeps it. The list is read once, which is enough because
                        // a name is only set when the loop ends.
                        var elems = collector.OfCategory(BuiltInCategory.OST_VolumeOfInterest).ToElements();
                        // i counts attempts, and 0 means no suffix. The loop always ends because
                        // elems is finite, so some suffix number is eventually unused.
                        int i = 0;
                        bool IsDone = false;
                        while (!IsDone)
                        {
                            // The scope box gets the trimmed rules joined by " OR ", plus a " (n)"
                            // suffix until no other scope box already has that name, ignoring case.
                            // Example: rules "A" and "B" give "A OR B"; if a box named "a or b"
                            // exists, "A OR B (1)" is tried, then "A OR B (2)".
                            var option_name_n = option_name;
                            if (i > 0) option_name_n += " (" + i + ")";
                            // Both names are lowercased with ToLower, which follows the current
                            // culture.
                            var result = elems.Where(x => x.Id != opt.ScopeBox.Id && x.Name.ToLower() == option_name_n.ToLower());
                            if (result.Count() < 1)
                            {
                                // The name is written through the built-in scope box name
                                // parameter inside the open transaction, before the commit below.
                                opt.ScopeBox.get_Parameter(BuiltInParameter.VOLUME_OF_INTEREST_NAME).Set(option_name_n);
                                IsDone = true;
                            }
                            i += 1;
                        }
                    }

                    t.Commit();
                }
            }
            catch (Exception ex)
            {
                // Any exception, including one from the rename, is reported here, and the
                // transaction is rolled back on dispose.
                ErrorMsg = "**ERROR**: " + ex.Message;
                Logger.LogError("SaveScopeBoxOption", ex);
            }
        }

        /// <summary>
        /// Stores auto-dimension conditions for one element. Any non-empty list is written without
        /// checking Rule, so a condition with a null Rule makes Trim throw, and the error is
        /// reported through ErrorMsg.
        /// </summary>
        public static void SaveExtOpeningAutoDim(Document doc, ExtOpeningAutoDim opt, ref string ErrorMsg)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(SaveExtOpeningAutoDim)}");
            try
            {
                using (var t = new Transaction(doc, "Save Exterior Opening Auto Dim"))
                {
                    t.Start();
                    var elemSchema = SchemaProvider.ExtOpeningAutoDimSchema();
                    var condSchema = SchemaProvider.ExtOpeningAutoDimConditionSchema();
                    var elemDao = ElementDaoFactory.Create(opt.Elem);
                    if (elemDao.GetEntity(elemSchema).IsValid()) elemDao.DeleteEntity(elemSchema);

                    if (opt.Conditions.Count > 0)
                    {
                        var optionsEntities = new List<Autodesk.Revit.DB.ExtensibleStorage.Entity>();
                        foreach (var cond in opt.Conditions)
                        {
                            var do_cond = EntityDao.EntityDaoFactory.CreateFromSchema(condSchema);
                            // The view is stored as an ElementId. The four side flags and three
                            // dimension flags are stored independently, so any combination,
                            // including none set, is saved as is.
                            do_cond.Set<ElementId>("View", cond.ViewId);
                            do_cond.Set<bool>("IsFront", cond.IsFront);
                            do_cond.Set<bool>("IsBack", cond.IsBack);
                            do_cond.Set<bool>("IsLeft", cond.IsLeft);
                            do_cond.Set<bool>("IsRight", cond.IsRight);
                            do_cond.Set<bool>("DimLeft", cond.DimLeft);
                            do_cond.Set<bool>("DimRight", cond.DimRight);
                            do_cond.Set<bool>("DimCenter", cond.DimCenter);
                            do_cond.Set<string>("Rule", cond.Rule.Trim());

                            var cond_entity = (Autodesk.Revit.DB.ExtensibleStorage.Entity)do_cond.WrappedObject;
                            optionsEntities.Add(new Autodesk.Revit.DB.ExtensibleStorage.Entity(cond_entity));
                        }

                        var doOptions = EntityDao.EntityDaoFactory.CreateFromSchema(elemSchema);
                        doOptions.Set<IList<Autodesk.Revit.DB.ExtensibleStorage.Entity>>("Conditions", optionsEntities);
                        elemDao.SetEntity(doOptions);
                    }

                    t.Commit();
                }
            }
            catch (Exception ex)
            {
                ErrorMsg = "**ERROR**: " + ex.Message;
                Logger.LogError("SaveExtOpeningAutoDim", ex);
            }
        }

        /// <summary>
        /// Stores workset rules for the whole document on the project information element rather
        /// than on workset elements. The list goes in an "Options" field instead of "Conditions".
        /// </summary>
        public static void SaveWorksetOptions(Document doc, List<WorksetModel> WorksetModels, ref string ErrorMsg)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(SaveWorksetOptions)}");
            try
            {
                var elemSchema = SchemaProvider.WorksetOptionsSchema();
                var condSchema = SchemaProvider.WorksetOptionSchema();
                using (var t = new Transaction(doc, "Save Workset Options"))
                {
                    t.Start();
                    var collector = new FilteredElementCollector(doc);
                    collector.OfCategory(BuiltInCategory.OST_ProjectInformation);
                    // A Revit document has one project information element, and the first match
                    // from the collector is taken.
                    ProjectInfo project_info = (ProjectInfo)collector.ElementAtOrDefault(0);
                    var elemDao = ElementDaoFactory.Create(project_info);
                    if (elemDao.GetEntity(elemSchema).IsValid()) elemDao.DeleteEntity(elemSchema);

                    // Models with a null or empty Rule are dropped. If none remain, the deleted
                    // entity is not replaced, so the workset options are cleared. Rules are stored
                    // untrimmed.
                    var models = from wsm in WorksetModels
                                 where !string.IsNullOrEmpty(wsm.Rule)
                                 select wsm;

                    // The query is deferred and runs twice, once for Count and once for the loop.
                    // Both runs see the same entries because WorksetModels is not changed in
                    // between.
                    if (models.Count() > 0)
                    {
                        var optionsEntities = new List<Autodesk.Revit.DB.ExtensibleStorage.Entity>();
                        foreach (var wsm in models)
                        {
                            var do_cond = EntityDao.EntityDaoFactory.CreateFromSchema(condSchema);
                            // The workset id is stored as its integer value in an int field, not
                            // as an ElementId.
                            do_cond.Set<int>("WorksetId", wsm.Workset.Id.IntegerValue);
                            do_cond.Set<string>("Rule", wsm.Rule);

                            var cond_entity = (Autodesk.Revit.DB.ExtensibleStorage.Entity)do_cond.WrappedObject;
                            optionsEntities.Add(new Autodesk.Revit.DB.ExtensibleStorage.Entity(cond_entity));
                        }

                        var doOptions = EntityDao.EntityDaoFactory.CreateFromSchema(elemSchema);
                        doOptions.Set<IList<Autodesk.Revit.DB.ExtensibleStorage.Entity>>("Options", optionsEntities);
                        elemDao.SetEntity(doOptions);
                    }

                    t.Commit();
                }
            }
            catch (Exception ex)
            {
                ErrorMsg = "**ERROR**: " + ex.Message;
                Logger.LogError("SaveWorksetOptions", ex);
            }
        }

        /// <summary>
        /// Stores one Rule string directly on the parent entity of each element in opt.Elems, with
        /// no condition sub-entities. If the transaction does not start, a warning is logged and
        /// nothing changes.
        /// </summary>
        public static void SaveObjectOptions(Document doc, ObjectOpt opt)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(SaveObjectOptions)}");
            using (var t = new Transaction(doc, "Save Object Option"))
            {
                if (t.Start() != TransactionStatus.Started)
                {
                    Logger.LogWarning($"Failed to start transaction in {nameof(OptionTools)}.{nameof(SaveObjectOptions)}");
                    return;
                }
                var elemSchema = SchemaProvider.ObjectOptionSchema();
                foreach (var e in opt.Elems)
                {
                    var elemDao = ElementDaoFactory.Create(e);
                    if (elemDao.GetEntity(elemSchema).IsValid()) elemDao.DeleteEntity(elemSchema);

                    // A null or empty rule leaves every element without an entity; otherwise the
                    // same trimmed rule is written to each element.
                    if (!string.IsNullOrEmpty(opt.Rule))
                    {
                        var doOptions = EntityDao.EntityDaoFactory.CreateFromSchema(elemSchema);
                        doOptions.Set<string>("Rule", opt.Rule.Trim());
                        elemDao.SetEntity(doOptions);
                    }
                }

                t.Commit();
            }
        }

        /// <summary>
        /// Stores property conditions on each element in opt.Elems. It uses the same first-Rule
        /// check and clearing as the link-file method and returns early if the transaction cannot
        /// start.
        /// </summary>
        public static void SavePropertyOptions(Document doc, PropertyOpt opt)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(SavePropertyOptions)}");
            using (var t = new Transaction(doc, "Save Property Option"))
            {
                if (t.Start() != TransactionStatus.Started)
                {
                    Logger.LogWarning($"Failed to start transaction in {nameof(OptionTools)}.{nameof(SavePropertyOptions)}");
                    return;
                }
                var elemSchema = SchemaProvider.PropertyOptionSchema();
                var condSchema = SchemaProvider.PropertyOptionConditionSchema();
                foreach (var e in opt.Elems)
                {
                    var elemDao = ElementDaoFactory.Create(e);
                    if (elemDao.GetEntity(elemSchema).IsValid()) elemDao.DeleteEntity(elemSchema);

                    if (opt.Conditions.Count > 0 && !string.IsNullOrEmpty(opt.Conditions[0].Rule))
                    {
                        var optionsEntities = new List<Autodesk.Revit.DB.ExtensibleStorage.Entity>();
                        foreach (var cond in opt.Conditions)
                        {
                            var do_cond = EntityDao.EntityDaoFactory.CreateFromSchema(condSchema);
                            do_cond.Set<string>("Rule", cond.Rule.Trim());
                            // A missing parameter id is stored as InvalidElementId, so the field
                            // is always set.
                            do_cond.Set<ElementId>("ParameterId", cond.ParameterId ?? ElementId.InvalidElementId);
                            // The value field depends on the selected parameter, checked in this
                            // order. ElementId storage goes to "AsElementId"; otherwise a
                            // parameter with enum values stores the chosen enum value's text, a
                            // yes/no parameter stores "1" or "0", and anything else stores
                            // OptValue as typed. Because ElementId is checked first, an ElementId
                            // parameter that also lists enum values still stores an element id.
                            if (cond.SelProperty.Parameter.StorageType == StorageType.ElementId)
                            {
                                do_cond.Set<ElementId>("AsElementId", cond.ElementId ?? ElementId.InvalidElementId);
                            }
                            else if (cond.SelProperty.EnumValues.Count > 0)
                            {
                                do_cond.Set<string>("AsString", cond.SelEnumValue.Value.ToString());
                            }
                            else if (cond.SelProperty.Parameter.Definition.GetDataType() == SpecTypeId.Boolean.YesNo)
                            {
                                // Convert.ToInt32 turns true into 1 and false into 0, so a
                                // YesNoValue of true is stored as "1".
                                do_cond.Set<string>("AsString", Convert.ToInt32(cond.YesNoValue).ToString());
                            }
                            else
                            {
                                do_cond.Set<string>("AsString", cond.OptValue);
                            }

                            var cond_entity = (Autodesk.Revit.DB.ExtensibleStorage.Entity)do_cond.WrappedObject;
                            optionsEntities.Add(new Autodesk.Revit.DB.ExtensibleStorage.Entity(cond_entity));
                        }

                        var doOptions = EntityDao.EntityDaoFactory.CreateFromSchema(elemSchema);
                        doOptions.Set<IList<Autodesk.Revit.DB.ExtensibleStorage.Entity>>("Conditions", optionsEntities);
                        elemDao.SetEntity(doOptions);
                    }
                }

                t.Commit();
            }
        }

        /// <summary>
        /// Stores text conditions on each element in opt.Elems, with the same first-Rule check and
        /// clearing as the property method. It neither checks that the transaction started nor
        /// catches exceptions.
        /// </summary>
        public static void SaveTextOptions(Document doc, TextOpt opt)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(SaveTextOptions)}");
            using (var t = new Transaction(doc, "Save Text Option"))
            {
                t.Start();
                var elemSchema = SchemaProvider.TextOptionSchema();
                var condSchema = SchemaProvider.TextOptionConditionSchema();
                foreach (var e in opt.Elems)
                {
                    var elemDao = ElementDaoFactory.Create(e);
                    if (elemDao.GetEntity(elemSchema).IsValid()) elemDao.DeleteEntity(elemSchema);

                    if (opt.Conditions.Count > 0 && !string.IsNullOrEmpty(opt.Conditions[0].Rule))
                    {
                        var optionsEntities = new List<Autodesk.Revit.DB.ExtensibleStorage.Entity>();
                        foreach (var cond in opt.Conditions)
                        {
                            var do_cond = EntityDao.EntityDaoFactory.CreateFromSchema(condSchema);
                            do_cond.Set<string>("Rule", cond.Rule.Trim());
                            // Prefix, Text and Suffix are stored as given, whitespace included;
                            // only Rule is trimmed.
                            do_cond.Set<string>("Prefix", cond.Prefix);
                            do_cond.Set<string>("Text", cond.Text);
                            do_cond.Set<string>("Suffix", cond.Suffix);
                            do_cond.Set<bool>("ReplaceText", cond.ReplaceText);

                            var cond_entity = (Autodesk.Revit.DB.ExtensibleStorage.Entity)do_cond.WrappedObject;
                            optionsEntities.Add(new Autodesk.Revit.DB.ExtensibleStorage.Entity(cond_entity));
                        }

                        var doOptions = EntityDao.EntityDaoFactory.CreateFromSchema(elemSchema);
                        doOptions.Set<IList<Autodesk.Revit.DB.ExtensibleStorage.Entity>>("Conditions", optionsEntities);
                        elemDao.SetEntity(doOptions);
                    }
                }

                t.Commit();
            }
        }
    }
}
