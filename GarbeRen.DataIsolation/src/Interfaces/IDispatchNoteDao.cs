/*
 * Declares dispatch note creation for each job kind, reading a note back with or without details,
 * and job status updates, plus lookups of selected project files and export views.
 * CreateDispatchNote and SaveDispatchNote have the same signatures as IDispatchNote, so one class
 * can satisfy both interfaces with the same two methods.
 */
using GarbeRen.DataIsolation.DTOs;
using System.Collections.Generic;
using System.Xml.Linq;

namespace GarbeRen.DataIsolation.Interfaces;
public interface IDispatchNoteDao
{
	void CreateLotDispatchNote(DispatchNoteDto dispatchNote);
	void CreateMasterSetDispatchNote(DispatchNoteDto masterSetDispatchNoteDto);
	void CreateMultifamilyDispatchNote(DispatchNoteDto dto);
	void FailJob(string msg);
	void UpdateModifiedDate();
	void CreateJobFile(DispatchNoteDto dispatchNote, string jobRootElemName);
	DispatchNoteDto GetDispatchNote(bool GetDetails);
	void AddJobFileElement(string jobFileFullName);
	XDocument CreateDispatchNote(DispatchNoteDto dispatchDto);
	void SaveDispatchNote(XDocument xdocDispatchNote);
	List<RevitProjectFileDto> GetSelProjectFiles();
	List<ViewModelDto> BuildExportViews(string optSetCode);
}
