/*
 * Adds, edits and deletes option packages, finds the packages that contain a given selection, and
 * looks one up through a template DTO.
 */
using GarbeRen.DataIsolation.DTOs;
using System.Collections.Generic;

namespace GarbeRen.DataIsolation.Interfaces;
public interface IOptPackageDao
{
	bool AddOptPackage(OptPackageDto op);
	bool EditOptPackage(OptPackageDto op, OptPackageDto top);
	bool DelOptPackage(OptPackageDto op);
	IList<OptPackageDto> GetOptPackagesContaining(OptSelDto os);
	OptPackageDto GetOptPackageByName(OptPackageDto opTmp);
}
