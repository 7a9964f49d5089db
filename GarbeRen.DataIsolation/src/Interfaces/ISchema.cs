/*
 * Looks up a schema field by name and returns a FieldDto that IEntityDao.Get can take.
 */
using GarbeRen.DataIsolation.DTOs;

namespace GarbeRen.DataIsolation.Interfaces;
public interface ISchema
{
	FieldDto GetField(string fieldName);
}
