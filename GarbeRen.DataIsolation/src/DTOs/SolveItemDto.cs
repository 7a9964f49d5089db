/*
 * Pairs an option set with a source file; both constructors mark the item valid, the second by
 * chaining to the first.
 */
namespace GarbeRen.DataIsolation.DTOs
{
	public class SolveItemDto
	{
		public OptSetDto OptSet { get; set; }
		public FileModelDto SourceFile { get; set; }
		public bool IsValid { get; set; }

		public SolveItemDto()
		{
			IsValid = true;
		}

		public SolveItemDto(OptSetDto ost, FileModelDto srcFile) : this()
		{
			OptSet = ost;
			SourceFile = srcFile;
		}
	}
}
