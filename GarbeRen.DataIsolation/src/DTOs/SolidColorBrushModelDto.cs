/*
 * Wraps a single WPF SolidColorBrush in a settable property.
 */
using System.Windows.Media;

namespace GarbeRen.DataIsolation.DTOs
{
	public class SolidColorBrushModelDto
	{
		public SolidColorBrush SolidColorBrush { get; set; }
	}
}
