/*
 * Builds a lot job summary from a given dispatch note DTO.
 */
using GarbeRen.DataIsolation.DTOs;

namespace GarbeRen.DataIsolation.Interfaces;
public interface ILotJobSummaryDao
{
	LotJobSummaryDto GetLotJobSummary(DispatchNoteDto dn);
}
