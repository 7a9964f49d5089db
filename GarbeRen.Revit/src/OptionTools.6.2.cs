/*
 * Stores user-edited option models on Revit elements as Extensible Storage entities, with one save
 * method per option kind. Each method starts a named transaction and wraps the target element in
 * an element DAO. It removes any entity already held under that option's schema, and when there is
 * something to store it builds a parent entity whose list field holds one child entity per
 * condition, attaches it and commits. Schemas come from SchemaProvider and fields are written by
 * name through entity DAOs, so the field names used here must match those schema definitions. The
 * methods with a try block report exceptions through ErrorMsg and the logger, while the object and
 * property savers log a warning and return when the transaction does not start.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.UI;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.Revit.Models;
using System;
using System.Collections.Generic;
using System.Linq;

namespace GarbeRen.Revit;

public static partial class OptionTools
{
	/// <summary>
	/// Stores the transform conditions of opt on opt.Elem, replacing any earlier entity. It also
	/// changes the cond objects in place: offsets are rounded, and rotate or mirror fields are
	/// cleared when those actions are off, so the caller's model matches what was saved. No
	/// condition count is checked, so an empty Conditions list stores an entity with an empty list.
	/// </summary>
	public static void SaveTransformOption(Document doc, TransformOpt opt, ref string ErrorMsg)
	{

		Logger.LogDebug($"{nameof(OptionTools)}.{nameof(SaveTransformOption)}");

		try
		{
			using var transaction = new Transaction(doc, "Save Transform Option");
			transaction.Start();
			var schema = SchemaProvider.TransformOptionSchema();
			var condSchema = SchemaProvider.TransformOptionConditionSchema();

			var elementDao = DataIsolation.DAOs.ElementDaoFactory.Create(opt.Elem);

			// Deleting first means SetEntity below writes a fresh entity instead of keeping fields
			// from the old one.
			if (elementDao.GetEntity(schema).IsValid())
				elementDao.DeleteEntity(schema);

			var condEntities = new List<Entity>();

			foreach (TransformOptCond cond in opt.Conditions)
			{
				var condEntityDao = DataIsolation.DAOs.EntityDao.EntityDaoFactory.CreateFromSchema(condSchema);

				// A rule such as " A " is stored as "A". A null Rule throws here and ends up in
				// the catch below, leaving the transaction uncommitted.
				condEntityDao.Set<string>("Rule", cond.Rule.Trim());
				condEntityDao.Set<bool>("Translate", cond.Translate);

				// X, Y and Z are written only when Translate is on; otherwise those fields keep
				// the schema default.
				if (cond.Translate)
				{
					// The rounded value is written back into cond, so 12.3456789 becomes 12.345679
					// both in storage and in the caller's model.
					cond.X.UserInputTypeDouble = Math.Round(cond.X.UserInputTypeDouble, 6);        //Prevent issue with Revit EPSILON check
					cond.Y.UserInputTypeDouble = Math.Round(cond.Y.UserInputTypeDouble, 6);        //Prevent issue with Revit EPSILON check
					cond.Z.UserInputTypeDouble = Math.Round(cond.Z.UserInputTypeDouble, 6);        //Prevent issue with Revit EPSILON check

					// Each offset is converted with the document's display unit system and
					// UnitTypeId.Millimeters, and the result is stored tagged with the inches
					// unit.
					var unitDto = MapperFactory.GetForgeTypeIdMapper().MapToDto(UnitTypeId.Inches);

					condEntityDao.Set<double>("X", Helpers.ConverterUnit.FromDisplayToInchesDouble(cond.X.UserInputTypeDouble, doc.DisplayUnitSystem, UnitTypeId.Millimeters), unitDto);
					condEntityDao.Set<double>("Y", Helpers.ConverterUnit.FromDisplayToInchesDouble(cond.Y.UserInputTypeDouble, doc.DisplayUnitSystem, UnitTypeId.Millimeters), unitDto);
					condEntityDao.Set<double>("Z", Helpers.ConverterUnit.FromDisplayToInchesDouble(cond.Z.UserInputTypeDouble, doc.DisplayUnitSystem, UnitTypeId.Millimeters), unitDto);
				}

				condEntityDao.Set<bool>("Rotate", cond.Rotate);
				if (cond.Rotate)
				{
					// A null or deleted plane (IsValidObject false) is skipped, leaving that field
					// unset while Rotate is still stored as true.
					if (cond.RotatePlane1 != null && cond.RotatePlane1.IsValidObject)
						condEntityDao.Set<ElementId>("RotatePlane1", cond.RotatePlane1.Id);

					if (cond.RotatePlane2 != null && cond.RotatePlane2.IsValidObject)
						condEntityDao.Set<ElementId>("RotatePlane2", cond.RotatePlane2.Id);

					var unitDto = MapperFactory.GetForgeTypeIdMapper().MapToDto(UnitTypeId.Degrees);
					// The angle is stored as given, tagged as degrees, with no rounding.
					condEntityDao.Set<double>("RotateAngle", cond.RotateAngle, unitDto);
				}
				else
				{
					// With Rotate off, nothing about rotation but the flag is stored, and the cond
					// is reset so stale planes and angle do not remain in the model object.
					cond.RotatePlane1 = null;
					cond.RotatePlane2 = null;
					cond.RotatePlanesSet = false;
					cond.RotateAngle = 0;
				}

				condEntityDao.Set<bool>("Mirror", cond.Mirror);
				// In every case other than Mirror on with a valid plane, including Mirror on with
				// a missing plane, the cond's plane is cleared and MirrorPlaneSet reset, while the
				// Mirror flag is still saved as given.
				if (cond.Mirror && cond.MirrorPlane != null && cond.MirrorPlane.IsValidObject)
					condEntityDao.Set<ElementId>("MirrorPlane", cond.MirrorPlane.Id);
				else
				{
					cond.MirrorPlane = null;
					cond.MirrorPlaneSet = false;
				}
				condEntityDao.Set<bool>("Copy", cond.Copy);

				var entity = (Entity)condEntityDao.WrappedObject;
				// A copy of the built child entity is added to the list that becomes the parent's
				// Conditions field.
				condEntities.Add(new Entity(entity));
			}

			var entityDao = DataIsolation.DAOs.EntityDao.EntityDaoFactory.CreateFromSchema(schema);
			entityDao.Set<IList<Entity>>("Conditions", condEntities);

			elementDao.SetEntity(entityDao);

			transaction.Commit();
		}
		catch (Exception ex)
		{
			// The "**ERROR**: " prefix plus the exception message is handed back through the
			// reference argument.
			ErrorMsg = $"**ERROR**: {ex.Message}";
			Logger.LogError(nameof(SaveTransformOption), ex);
		}
	}

	/// <summary>
	/// Writes the same condition list to every element in opt.Elems. The old entity is removed from
	/// each element, and a new one is written only when the first condition has a rule, so an empty
	/// first rule clears the option on all of them. There is no try block here, so exceptions reach
	/// the caller.
	/// </summary>
	public static void SaveLinkedFileOption(Document doc, LinkedFileOpt opt, ref string ErrorMsg)
	{
		Logger.LogDebug($"{nameof(OptionTools)}.{nameof(SaveLinkedFileOption)}");

		using var transaction = new Transaction(doc, "Save Linked File Option");
		transaction.Start();
		var schema = SchemaProvider.LinkedFileOptionSchema();
		var condSchema = SchemaProvider.LinkedFileOptionConditionSchema();
		foreach (Element elem in opt.Elems)
		{
			var elementDao = DataIsolation.DAOs.ElementDaoFactory.Create(elem);
			if (elementDao.GetEntity(schema).IsValid())
				elementDao.DeleteEntity(schema);

			// Only the first condition's Rule is tested; later conditions are stored whatever
			// their rule.
			if (opt.Conditions.Count > 0 && !string.IsNullOrEmpty(opt.Conditions[0].Rule))
			{
				var condEntities = new List<Entity>();
				foreach (LinkedFileOptCond cond in opt.Conditions)
				{
					var condEntityDao = DataIsolation.DAOs.EntityDao.EntityDaoFactory.CreateFromSchema(condSchema);
					condEntityDao.Set<string>("Rule", cond.Rule.Trim());
					// Both paths are stored as given, without trimming.
					condEntityDao.Set<string>("FileAddress", cond.CurrentFilePath);
					condEntityDao.Set<string>("NewFileAddress", cond.NewFilePath);

					var entity = (Entity)condEntityDao.WrappedObject;
					condEntities.Add(new Entity(entity));
				}

				var entityDao = DataIsolation.DAOs.EntityDao.EntityDaoFactory.CreateFromSchema(schema);				
				entityDao.Set<IList<Entity>>("Conditions", condEntities);

				elementDao.SetEntity(entityDao);
			}
		}
		transaction.Commit();
	}

	/// <summary>
	/// Stores plane conditions on opt.ScopeBox and renames the box after its rules joined with " OR
	/// ", made unique among the model's scope boxes. The rename happens only when conditions are
	/// stored; with an empty first rule the old entity is removed and the name is left as it was.
	/// </summary>
	public static void SaveScopeBoxOption(Document doc, ScopeBoxOpt opt, ref string ErrorMsg)
	{
		Logger.LogDebug($"{nameof(OptionTools)}.{nameof(SaveScopeBoxOption)}");

		try
		{
			using var transaction = new Transaction(doc, "Save Scope Box Option");

			transaction.Start();

			var elementDao = DataIsolation.DAOs.ElementDaoFactory.Create(opt.ScopeBox);

			if (elementDao.GetEntity(SchemaProvider.ScopeBoxOptionSchema()).IsValid())
				elementDao.DeleteEntity(SchemaProvider.ScopeBoxOptionSchema());

			if (opt.Conditions.Count > 0 && !string.IsNullOrEmpty(opt.Conditions[0].Rule))
			{

				string conditions = "";
				var condEntities = new List<Entity>();
				foreach (ScopeBoxOptCond cond in opt.Conditions)
				{
					// The first rule starts the name and each later rule is appended after " OR ",
					// so rules " A" and "B " give "A OR B".
					if (string.IsNullOrEmpty(conditions))
						conditions = cond.Rule.Trim();
					else
					{
						conditions += " OR " + cond.Rule.Trim();
					}

					var condEntityDao = DataIsolation.DAOs.EntityDao.EntityDaoFactory.CreateFromSchema(SchemaProvider.ScopeBoxOptionConditionSchema());

					condEntityDao.Set<string>("Rule", cond.Rule.Trim());
					// Each of the four plane fields is written only when its plane is non-null and
					// still valid; the rest stay unset.
					if (cond.FromPlane1 != null && cond.FromPlane1.IsValidObject)
						condEntityDao.Set<ElementId>("FromPlane1", cond.FromPlane1.Id);

					if (cond.FromPlane2 != null && cond.FromPlane2.IsValidObject)
						condEntityDao.Set<ElementId>("FromPlane2", cond.FromPlane2.Id);

					if (cond.ToPlane1 != null && cond.ToPlane1.IsValidObject)
						condEntityDao.Set<ElementId>("ToPlane1", cond.ToPlane1.Id);

					if (cond.ToPlane2 != null && cond.ToPlane2.IsValidObject)
						condEntityDao.Set<ElementId>("ToPlane2", cond.ToPlane2.Id);

					var entity = (Entity)condEntityDao.WrappedObject;
					condEntities.Add(new Entity(entity));
				}

				var entityDao = DataIsolation.DAOs.EntityDao.EntityDaoFactory.CreateFromSchema(SchemaProvider.ScopeBoxOptionSchema());
				entityDao.Set<IList<Entity>>("Conditions", condEntities);

				elementDao.SetEntity(entityDao);

				//Verify that no two scope boxes get the same name
				var collector = new FilteredElementCollector(doc);
				// The list holds every scope box, opt.ScopeBox included, which the query below
				// excludes by id.
				IList<Element> scopeBoxes = collector.OfCategory(BuiltInCategory.OST_VolumeOfInterest).ToElements();

				int NameCheck = 0;
				bool finished = false;
				while (!finished)
				{
					// Each pass tries the joined rule text, then appends " (1)", " (2)" and so on
					// until no other scope box in the model holds that name. Example: rules "A" and "B"
					// give "A OR B", and if that is taken, "A OR B (1)". The box being renamed is
					// skipped, so a box that already holds the name keeps it.
					string newname = conditions;
					// Pass 0 tries the bare name, so the first suffix tried is " (1)".
					if (NameCheck > 0)
						newname = conditions + " (" + NameCheck + ")";

					var result = from scopeBox in scopeBoxes
								 where scopeBox.Id != opt.ScopeBox.Id
								 && scopeBox.get_Parameter(BuiltInParameter.VOLUME_OF_INTEREST_NAME)?.AsString() == newname
								 select scopeBox;
					// Count() runs the query again over the collected list on every pass. Each
					// other box holds one name, so a free name is found within one more pass than
					// there are scope boxes.
					if (result.Count() < 1)
					{
						(opt.ScopeBox.get_Parameter(BuiltInParameter.VOLUME_OF_INTEREST_NAME)).Set(newname);
						finished = true;
					}
					// Incremented even on the finishing pass, which has no effect since the loop
					// then ends.
					NameCheck += 1;
				}
			}

			transaction.Commit();
		}
		catch (Exception ex)
		{
			ErrorMsg = $"**ERROR**: {ex.Message}";
			Logger.LogError(nameof(SaveScopeBoxOption), ex);
		}
	}

	/// <summary>
	/// Stores dimensioning conditions on opt.Elem: for each condition, the view id, the four side
	/// flags, the three dimension placement flags and the trimmed rule.
	/// </summary>
	public static void SaveExtOpeningAutoDim(Document doc, ExtOpeningAutoDim opt, ref string ErrorMsg)
	{
		Logger.LogDebug($"{nameof(OptionTools)}.{nameof(SaveExtOpeningAutoDim)}");

		try
		{
			using var transaction = new Transaction(doc, "Save Exterior Opening Auto Dim");

			transaction.Start();
			var schema = SchemaProvider.ExtOpeningAutoDimSchema();
			var condSchema = SchemaProvider.ExtOpeningAutoDimConditionSchema();
			var elementDao = DataIsolation.DAOs.ElementDaoFactory.Create(opt.Elem);

			if (elementDao.GetEntity(schema).IsValid())
				elementDao.DeleteEntity(schema);

			// Here only the count is tested, so conditions are stored even when the first rule is
			// empty; a null Rule throws at Trim and is reported through ErrorMsg.
			if (opt.Conditions.Count > 0)
			{
				var condEntities = new List<Entity>();

				foreach (ExtOpeningAutoDimCond cond in opt.Conditions)
				{
					var condEntityDao = DataIsolation.DAOs.EntityDao.EntityDaoFactory.CreateFromSchema(condSchema);
					condEntityDao.Set<ElementId>("View", cond.ViewId);
					condEntityDao.Set<bool>("IsFront", cond.IsFront);
					condEntityDao.Set<bool>("IsBack", cond.IsBack);
					condEntityDao.Set<bool>("IsLeft", cond.IsLeft);
					condEntityDao.Set<bool>("IsRight", cond.IsRight);
					condEntityDao.Set<bool>("DimLeft", cond.DimLeft);
					condEntityDao.Set<bool>("DimRight", cond.DimRight);
					condEntityDao.Set<bool>("DimCenter", cond.DimCenter);
					condEntityDao.Set<string>("Rule", cond.Rule.Trim());

					var entity = (Entity)condEntityDao.WrappedObject;
					condEntities.Add(new Entity(entity));
				}

				var entityDao = DataIsolation.DAOs.EntityDao.EntityDaoFactory.CreateFromSchema(schema);
				entityDao.Set<IList<Entity>>("Conditions", condEntities);

				elementDao.SetEntity(entityDao);
			}
			transaction.Commit();
		}
		catch (Exception ex)
		{
			ErrorMsg = $"**ERROR**: {ex.Message}";
			Logger.LogError(nameof(SaveExtOpeningAutoDim), ex);
		}
	}

	/// <summary>
	/// Stores workset rules on the project information element, so they apply to the whole document
	/// rather than to one element.
	/// </summary>
	public static void SaveWorksetOptions(Document doc, List<WorksetModel> WorksetModels, ref string ErrorMsg)
	{
		Logger.LogDebug($"{nameof(OptionTools)}.{nameof(SaveWorksetOptions)}");

		try
		{
			var schema = SchemaProvider.WorksetOptionsSchema();
			var optionSchema = SchemaProvider.WorksetOptionSchema();

			using var transaction = new Transaction(doc, "Save Workset Options");

			transaction.Start();
			var collector = new FilteredElementCollector(doc);
			collector.OfCategory(BuiltInCategory.OST_ProjectInformation);
			// The first ProjectInformation element found hosts the entity.
			var projInfo = (ProjectInfo)collector.ElementAtOrDefault(0);

			var elementDao = DataIsolation.DAOs.ElementDaoFactory.Create(projInfo);

			if (elementDao.GetEntity(schema).IsValid())
				elementDao.DeleteEntity(schema);

			// Models with a null or empty Rule are dropped; the query is lazy and is evaluated
			// both by Count() and by the loop.
			var worksetModels = WorksetModels.Where(wsm => !string.IsNullOrEmpty(wsm.Rule));

			if (worksetModels.Count() > 0)
			{
				var optionEntities = new List<Entity>();

				foreach (WorksetModel wsModel in worksetModels)
				{
					var optionEntityDao = DataIsolation.DAOs.EntityDao.EntityDaoFactory.CreateFromSchema(optionSchema);
					// The workset is stored by its integer id value, and the rule is stored
					// untrimmed.
					optionEntityDao.Set<int>("WorksetId", wsModel.Workset.Id.IntegerValue);
					optionEntityDao.Set<string>("Rule", wsModel.Rule);

					var entity = (Entity)optionEntityDao.WrappedObject;
					optionEntities.Add(new Entity(entity));
				}

				var entityDao = DataIsolation.DAOs.EntityDao.EntityDaoFactory.CreateFromSchema(schema);
				entityDao.Set<IList<Entity>>("Options", optionEntities);

				elementDao.SetEntity(entityDao);
			}
			transaction.Commit();
		}
		catch (Exception ex)
		{
			ErrorMsg = $"**ERROR**: {ex.Message}";
			Logger.LogError(nameof(SaveWorksetOptions), ex);
		}
	}

	/// <summary>
	/// Stores a single Rule field directly on the parent entity of each element in opt.Elems, with
	/// no child list. A null or empty Rule clears the option from every element.
	/// </summary>
	public static void SaveObjectOptions(Document doc, ObjectOpt opt)
	{
		Logger.LogDebug($"{nameof(OptionTools)}.{nameof(SaveObjectOptions)}");

		using var transaction = new Transaction(doc, "Save Object Option");
		// If the transaction does not start, the warning is logged and no element is touched.
		if (transaction.Start() != TransactionStatus.Started)
		{
			Logger.LogWarning($"Failed to start transaction in {nameof(OptionTools)}.{nameof(SaveObjectOptions)}");
			return;
		}
		var schema = SchemaProvider.ObjectOptionSchema();
		foreach (Element elem in opt.Elems)
		{
			var elementDao = DataIsolation.DAOs.ElementDaoFactory.Create(elem);
			if (elementDao.GetEntity(schema).IsValid())
				elementDao.DeleteEntity(schema);

			if (!string.IsNullOrEmpty(opt.Rule))
			{
				var entityDao = DataIsolation.DAOs.EntityDao.EntityDaoFactory.CreateFromSchema(schema);

				entityDao.Set<string>("Rule", opt.Rule.Trim());

				elementDao.SetEntity(entityDao);
			}
		}
		transaction.Commit();
	}

	/// <summary>
	/// Stores property conditions on each element in opt.Elems. Each child holds the trimmed rule,
	/// the parameter id and one value, chosen by the first match in order: ElementId storage,
	/// enumerated values, Yes/No type, then plain text.
	/// </summary>
	public static void SavePropertyOptions(Document doc, PropertyOpt opt)
	{
		Logger.LogDebug($"{nameof(OptionTools)}.{nameof(SavePropertyOptions)}");

		using var transaction = new Transaction(doc, "Save Property Option");
		if (transaction.Start() != TransactionStatus.Started)
		{
			Logger.LogWarning($"Failed to start transaction in {nameof(OptionTools)}.{nameof(SavePropertyOptions)}");
			return;
		}
		var schema = SchemaProvider.PropertyOptionSchema();
		var condSchema = SchemaProvider.PropertyOptionConditionSchema();
		foreach (Element elem in opt.Elems)
		{
			var elementDao = DataIsolation.DAOs.ElementDaoFactory.Create(elem);
			if (elementDao.GetEntity(schema).IsValid())
				elementDao.DeleteEntity(schema);

			if (opt.Conditions.Count > 0 && !string.IsNullOrEmpty(opt.Conditions[0].Rule))
			{
				var condEntities = new List<Entity>();

				foreach (PropertyOptCond cond in opt.Conditions)
				{
					var condEntityDao = DataIsolation.DAOs.EntityDao.EntityDaoFactory.CreateFromSchema(condSchema);

					condEntityDao.Set<string>("Rule", cond.Rule.Trim());
					// A null ParameterId becomes InvalidElementId, so the field always holds an
					// id.
					condEntityDao.Set<ElementId>("ParameterId", cond.ParameterId == null ? ElementId.InvalidElementId : cond.ParameterId);

					// ElementId parameters are tested first, so such a parameter with enumerated
					// values still stores an element id.
					if (cond.SelProperty.Parameter.StorageType == StorageType.ElementId)
					{
						condEntityDao.Set<ElementId>("AsElementId", cond.ElementId == null ? ElementId.InvalidElementId : cond.ElementId);
					}
					else if (cond.SelProperty.EnumValues.Count > 0)
						condEntityDao.Set<string>("AsString", cond.SelEnumValue.Value.ToString());
					else if (cond.SelProperty.Parameter.Definition.GetDataType() == SpecTypeId.Boolean.YesNo)
						condEntityDao.Set<string>("AsString", Convert.ToInt32(cond.YesNoValue).ToString());
					else
					{
						// Any other parameter stores OptValue unchanged; for a Yes/No parameter
						// above, true is stored as "1" and false as "0".
						condEntityDao.Set<string>("AsString", cond.OptValue);
					}
					var entity = (Entity)condEntityDao.WrappedObject;
					condEntities.Add(new Entity(entity));
				}

				var entityDao = DataIsolation.DAOs.EntityDao.EntityDaoFactory.CreateFromSchema(schema);
				entityDao.Set<IList<Entity>>("Conditions", condEntities);

				elementDao.SetEntity(entityDao);
			}
		}
		transaction.Commit();
	}

	/// <summary>
	/// Stores text conditions on each element in opt.Elems: trimmed rule, prefix, text, suffix and
	/// the ReplaceText flag. It follows the same pattern as the linked-file saver: the old entity
	/// is always removed, and a new one is written only when the first condition has a rule.
	/// </summary>
	public static void SaveTextOptions(Document doc, TextOpt opt)
	{
		Logger.LogDebug($"{nameof(OptionTools)}.{nameof(SaveTextOptions)}");

		using var transaction = new Transaction(doc, "Save Text Option");

		transaction.Start();
		var schema = SchemaProvider.TextOptionSchema();
		var condSchema = SchemaProvider.TextOptionConditionSchema();
		foreach (Element elem in opt.Elems)
		{
			var elementDao = DataIsolation.DAOs.ElementDaoFactory.Create(elem);
			if (elementDao.GetEntity(schema).IsValid())
				elementDao.DeleteEntity(schema);

			if (opt.Conditions.Count > 0 && !string.IsNullOrEmpty(opt.Conditions[0].Rule))
			{
				var condEntities = new List<Entity>();
				foreach (TextOptCond cond in opt.Conditions)
				{
					var condEntityDao = DataIsolation.DAOs.EntityDao.EntityDaoFactory.CreateFromSchema(condSchema);

					condEntityDao.Set<string>("Rule", cond.Rule.Trim());
					// Prefix, text and suffix are stored untrimmed, so surrounding spaces are
					// kept.
					condEntityDao.Set<string>("Prefix", cond.Prefix);
					condEntityDao.Set<string>("Text", cond.Text);
					condEntityDao.Set<string>("Suffix", cond.Suffix);
					condEntityDao.Set<bool>("ReplaceText", cond.ReplaceText);

					var entity = (Entity)condEntityDao.WrappedObject;
					condEntities.Add(new Entity(entity));
				}

				var entityDao = DataIsolation.DAOs.EntityDao.EntityDaoFactory.CreateFromSchema(schema);
				entityDao.Set<IList<Entity>>("Conditions", condEntities);

				elementDao.SetEntity(entityDao);
			}
		}
		transaction.Commit();
	}
}
