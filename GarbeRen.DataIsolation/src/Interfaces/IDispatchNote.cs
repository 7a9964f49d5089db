/*
 * Builds a dispatch note XDocument from a DTO, and saves such a document as a separate call.
 */
using GarbeRen.DataIsolation.DTOs;
using System.Xml.Linq;

namespace GarbeRen.DataIsolation.Interfaces;
public interface IDispatchNote
{
	XDocument CreateDispatchNote(DispatchNoteDto dispatchDto);
	void SaveDispatchNote(XDocument xdocDispatchNote);
}
