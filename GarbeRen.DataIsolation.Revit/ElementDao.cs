using System;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.EntityDao;
using GarbeRen.DataIsolation.Interfaces;

namespace GarbeRen.DataIsolation;

/// <summary>
/// Wraps one Revit element. An element keeps at most one entity per schema; the entity handed out
/// is a copy, so changes reach the element only through SetEntity.
/// </summary>
public class ElementDao : IElementDao
{
	private readonly Element element;

	internal ElementDao(Element element)
	{
		this.element = element ?? throw new ArgumentNullException(nameof(element));
	}

	public Element GetElement()
	{
		return element;
	}

	/// <summary>
	/// An element can hold no entity of a schema the session has not registered, so that case
	/// gives an invalid entity without registering the schema.
	/// </summary>
	public IEntityDao GetEntity(SchemaDto schema)
	{
		var revitSchema = RevitSchemas.Find(schema);
		return EntityDaoFactory.CreateFromEntity(revitSchema == null ? new Entity() : element.GetEntity(revitSchema));
	}

	public bool HasEntity(SchemaDto schema)
	{
		return GetEntity(schema).IsValid();
	}

	/// <summary>
	/// Stores the entity under its own schema, replacing the element's entity of that schema.
	/// </summary>
	public void SetEntity(IEntityDao ent)
	{
		if (ent == null) throw new ArgumentNullException(nameof(ent));
		element.SetEntity((Entity)ent.WrappedObject);
	}

	public void DeleteEntity(SchemaDto schema)
	{
		var revitSchema = RevitSchemas.Find(schema);
		if (revitSchema != null) element.DeleteEntity(revitSchema);
	}
}
