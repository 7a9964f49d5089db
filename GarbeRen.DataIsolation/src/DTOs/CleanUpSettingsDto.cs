/*
 * Independent on/off flags, one per kind of file or backup that a clean-up may target. Nothing
 * here ties the select-all flag to the others.
 */
namespace GarbeRen.DataIsolation.DTOs;

public class CleanUpSettingsDto
{
    public bool IsProjectFileSelected { get; set; }
    public bool IsSheetsFileSelected { get; set; }
    public bool IsXMLFileSelected { get; set; }
    public bool IsSelectAllSelected { get; set; }
    public bool IsBackupSolvedFilesSelected { get; set; }
    public bool IsSolvedXMLFileSelected { get; set; }
    public bool IsSolveHistoryXMLFileSelected { get; set; }
    public bool IsBackupRevitFilesSelected { get; set; }
    public bool IsPostBackupRevitFilesSelected { get; set; }
}
