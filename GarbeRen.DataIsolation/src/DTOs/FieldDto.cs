/*
 * Describes one schema field: its name, .NET type, owning schema, container and spec type strings,
 * and an optional sub-schema GUID.
 */
using System;

namespace GarbeRen.DataIsolation.DTOs;

public class FieldDto
{
    public string Name { get; set; }
    public Type? FieldType { get; set; }
    public SchemaDto Schema { get; set; }
    public string ContainerType { get; set; }
    public string SpecTypeId { get; set; }
    public Guid? SubSchemaGUID { get; set; }
}
