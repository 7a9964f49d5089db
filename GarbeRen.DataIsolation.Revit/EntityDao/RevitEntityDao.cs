using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Fields;
using GarbeRen.DataIsolation.Interfaces;

namespace GarbeRen.DataIsolation.EntityDao;

/// <summary>
/// Reads and writes the fields of one Revit entity. Values are T as Revit stores them (simple
/// values, IList&lt;T&gt; for arrays, Entity for sub-entities); with a unit, numbers are converted
/// from and to Revit's internal units. Revit's own exceptions (unknown field, wrong type, invalid
/// entity) reach the caller unchanged.
/// </summary>
internal sealed class RevitEntityDao : IEntityDao
{
	private readonly Entity entity;

	internal RevitEntityDao(Entity entity)
	{
		this.entity = entity;
	}

	public object WrappedObject => entity;

	public bool IsValid()
	{
		return entity.IsValid();
	}

	public void Clear(string fieldName)
	{
		entity.Clear(fieldName);
	}

	public void Set<T>(string fieldName, T value)
	{
		entity.Set<T>(fieldName, value);
	}

	public void Set<T>(string fieldName, T value, ForgeTypeIdDto unitTypeId)
	{
		entity.Set<T>(fieldName, value, Unit(unitTypeId));
	}

	public T Get<T>(string fieldName)
	{
		return entity.Get<T>(fieldName);
	}

	public T Get<T>(string fieldName, ForgeTypeIdDto unitTypeId)
	{
		return entity.Get<T>(fieldName, Unit(unitTypeId));
	}

	/// <summary>
	/// The field is resolved in its own schema, so a field of another schema is refused by Revit.
	/// </summary>
	public T Get<T>(FieldDto field)
	{
		return entity.Get<T>(FieldFactory.GetFieldRevit(field.Schema, field.Name));
	}

	public T Get<T>(FieldDto field, ForgeTypeIdDto unitTypeId)
	{
		return entity.Get<T>(FieldFactory.GetFieldRevit(field.Schema, field.Name), Unit(unitTypeId));
	}

	private static ForgeTypeId Unit(ForgeTypeIdDto unitTypeId)
	{
		return MapperFactory.GetForgeTypeIdMapper().MapToDomain(unitTypeId);
	}
}
