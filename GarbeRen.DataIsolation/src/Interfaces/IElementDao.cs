/*
 * Gets and deletes entities located by a SchemaDto, and stores an IEntityDao back on the element.
 */
using GarbeRen.DataIsolation.DTOs;

namespace GarbeRen.DataIsolation.Interfaces;
public interface IElementDao
{
	IEntityDao GetEntity(SchemaDto schema);
	void DeleteEntity(SchemaDto schema);
	void SetEntity(IEntityDao ent);
}
