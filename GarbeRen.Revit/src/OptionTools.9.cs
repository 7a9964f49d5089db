/*
 * Groups the given elements by the text option each one yields, keeping one entry per distinct
 * option and collecting its elements in Elems.
 */
using GarbeRen.DataIsolation;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.Revit.Models;
using Autodesk.Revit.DB;
using Microsoft.VisualBasic.CompilerServices;


using GarbeRen.Logging;
#pragma warning disable CS0108
namespace GarbeRen.Revit;
 public static partial class OptionTools
{
	public static List<TextOpt> GetDistinctTextOptions(Document doc, List<Element> _elems)
	{
        Logger.LogDebug( $"{nameof(OptionTools)}.{nameof(GetDistinctTextOptions)}" );
        var listDTO = new List<TextOpt>();
		foreach (var element in _elems)
		{
			var newto = GetTextOption( doc, element );
			var sameto = newto.FindDuplicate(listDTO);
			// With no matching entry, this option starts a new group, so groups keep first-seen
			// order.
			if ( sameto == null )
			{
				newto.Elems.Add( element );
				listDTO.Add( newto );
			}
			else
				sameto.Elems.Add( element );
		}
		// Empty input returns an empty list.
		return listDTO;
	}
}
