/*
 * Pairs a source view name with an option set code.
 */
namespace GarbeRen.DataIsolation.DTOs
{
	public class ViewModelDto
	{
		public string SourceViewName { get; set; }
		public string OptSetCode { get; set; }
	}
}
