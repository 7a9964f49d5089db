/*
 * Holds one QC option set item with review status fields. OptSels is get-only and starts empty, so
 * callers fill it in place, and the two-argument constructor sets only Code and Name.
 */
using System.Collections.Generic;

namespace GarbeRen.DataIsolation.DTOs
{
	public class QcOptionSetItemDto
	{
		public string Code { get; set; }
		public string Name { get; set; }
		public string Description { get; set; }
		public IList<OptSelDto> OptSels { get; } = new List<OptSelDto>();
		public string Status { get; set; }
		public string ReviewedBy { get; set; }
		public string ReviewedDate { get; set; }
		public bool IsStale { get; set; }

		public QcOptionSetItemDto() { }

		public QcOptionSetItemDto(string code, string name) : this()
		{
			Code = code;
			Name = name;
		}
	}
}
