/*
 * Updates one option set file, given the old and new option set.
 */
using GarbeRen.DataIsolation.DTOs;
using System.IO;

namespace GarbeRen.DataIsolation.Interfaces;
public interface IOptionSetFile
{
	bool UpdateOptionSetFile(FileInfo fi, OptSetDto oldOptSetDto, OptSetDto newOptSetDto);
}
