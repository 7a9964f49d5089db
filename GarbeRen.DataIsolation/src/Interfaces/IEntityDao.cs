/*
 * Wraps an entity with typed field access by name or by FieldDto, and with or without a unit given
 * as ForgeTypeIdDto.
 */
using GarbeRen.DataIsolation.DTOs;

namespace GarbeRen.DataIsolation.Interfaces;
public interface IEntityDao
{
	void Clear(string fieldName);
	bool IsValid();
	void Set<T>(string fieldName, T value);
	void Set<T>(string fieldName, T value, ForgeTypeIdDto unitTypeId);
	T Get<T>(FieldDto field);
	T Get<T>(string fieldName);
	T Get<T>(string fieldName, ForgeTypeIdDto unitTypeId);
	T Get<T>(FieldDto field, ForgeTypeIdDto unitTypeId);
	/// <summary>
	/// Exposes the wrapped entity only as object, so callers must cast it.
	/// </summary>
	object WrappedObject { get; }
}
