/*
 * Reads and saves the whole list of lot sheets, with one call each way.
 */
using GarbeRen.DataIsolation.DTOs;
using System.Collections.Generic;

namespace GarbeRen.DataIsolation.Interfaces;
public interface ILotSheetDao
{
	IList<LotSheetDto> GetLotSheets();
	void SaveLotSheets(IList<LotSheetDto> lotSheets);
}
