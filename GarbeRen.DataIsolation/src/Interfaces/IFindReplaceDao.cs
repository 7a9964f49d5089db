/*
 * Takes a find selection and a replace selection, and applies them to option sets, option packages
 * or option selection rules. Only the option set variant returns a list of FindReplaceDto.
 */
using GarbeRen.DataIsolation.DTOs;
using System.Collections.Generic;

namespace GarbeRen.DataIsolation.Interfaces;
public interface IFindReplaceDao
{
	IList<FindReplaceDto> FindReplaceOptSet(OptSelDto findOS, OptSelDto replaceOS);
	void FindReplaceOptPackage(OptSelDto findOS, OptSelDto replaceOS);
	void FindReplaceOptSelRules(OptSelDto findOS, OptSelDto replaceOS);

}
