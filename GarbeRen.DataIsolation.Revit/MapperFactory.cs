using System;
using Autodesk.Revit.DB;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;

namespace GarbeRen.DataIsolation;

/// <summary>
/// Mappers between Revit values and the DTOs of GarbeRen.DataIsolation.
/// </summary>
public static class MapperFactory
{
	public static IMapper<ForgeTypeId, ForgeTypeIdDto> GetForgeTypeIdMapper()
	{
		return new ForgeTypeIdMapper();
	}

	/// <summary>
	/// A unit or spec id travels as its TypeId text alone.
	/// </summary>
	private sealed class ForgeTypeIdMapper : IMapper<ForgeTypeId, ForgeTypeIdDto>
	{
		public ForgeTypeId MapToDomain(ForgeTypeIdDto dto)
		{
			if (dto == null) throw new ArgumentNullException(nameof(dto));
			return new ForgeTypeId(dto.TypeId);
		}

		public ForgeTypeIdDto MapToDto(ForgeTypeId domain)
		{
			if (domain == null) throw new ArgumentNullException(nameof(domain));
			return new ForgeTypeIdDto { TypeId = domain.TypeId };
		}
	}
}
