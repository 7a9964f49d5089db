/*
 * A schema whose Guid is fixed at construction, with a name defaulting to empty, read and write
 * access levels, and a get-only field list that starts empty.
 */
using System.Collections.Generic;

namespace GarbeRen.DataIsolation.DTOs
{
	public class SchemaDto
	{
		public string Guid { get; }
		public string Name { get; set; } = string.Empty;
		public AccessLevelDto ReadAccessLevel { get; set; }
		public AccessLevelDto WriteAccessLevel { get; set; }
		public List<FieldDto> Fields { get; } = new();

		public SchemaDto(string guid)
		{
			Guid = guid;
		}
	}
}
