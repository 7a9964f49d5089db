using System;
using Autodesk.Revit.DB.ExtensibleStorage;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;

namespace GarbeRen.DataIsolation.EntityDao;

/// <summary>
/// Hands out entity DAOs: a new entity of a schema, an existing entity, or a copy of another DAO's
/// entity.
/// </summary>
public static class EntityDaoFactory
{
	/// <summary>
	/// A new, empty entity of the schema; a schema the session lacks is first built from the DTO.
	/// </summary>
	public static IEntityDao CreateFromSchema(SchemaDto schema)
	{
		return new RevitEntityDao(new Entity(RevitSchemas.GetOrCreate(schema)));
	}

	/// <summary>
	/// Wraps the entity itself, so writes through the DAO change it.
	/// </summary>
	public static IEntityDao CreateFromEntity(Entity entity)
	{
		if (entity == null) throw new ArgumentNullException(nameof(entity));
		return new RevitEntityDao(entity);
	}

	/// <summary>
	/// Wraps a copy of the DAO's entity, so later writes to either side leave the other unchanged.
	/// </summary>
	public static IEntityDao CreateFromDao(IEntityDao dao)
	{
		if (dao == null) throw new ArgumentNullException(nameof(dao));
		return new RevitEntityDao(new Entity((Entity)dao.WrappedObject));
	}
}
