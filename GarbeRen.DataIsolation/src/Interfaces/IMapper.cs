/*
 * Converts between a domain type and its DTO in both directions.
 */
namespace GarbeRen.DataIsolation.Interfaces;
public interface IMapper<TDomain, Dto>
{
	TDomain MapToDomain(Dto dto);
	Dto MapToDto(TDomain domain);
}
