/*
 * Holds the state that a solve shares between its steps: option sets and selections, all and
 * selected project files, views to export, the project directory, solve items, the handler and
 * Revit save-as options. Every property is a plain get/set over its field with no validation, so
 * each is null until assigned, and lists are shared by reference with whoever set them.
 */
using Autodesk.Revit.DB;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Models;
using System.Collections.Generic;
using System.IO;

namespace GarbeRen.Revit;

public class SolveContext
{
    private OptSet _Ost;
    private IEnumerable<RevitProjectFile> _AllProjectFiles;
    private List<RevitProjectFile> _SelProjectFiles;
    private List<ViewModel> _ExportViews;
    private DirectoryInfo _DiProj;
    private List<SolveItems> _SolveItemsList;
    private SolveHandler _Handler;
    private Autodesk.Revit.DB.SaveAsOptions _Sao;
    private List<OptSel> _OptSels;

    #region public properties

    public OptSet Ost
    {
        get { return _Ost; }
        set { _Ost = value; }
    }
    /// <summary>
    /// As an IEnumerable, this can be a deferred query that runs again each time it is enumerated.
    /// </summary>
    public IEnumerable<RevitProjectFile> AllProjectFiles
    {
        get { return _AllProjectFiles; }
        set { _AllProjectFiles = value; }
    }
    public List<RevitProjectFile> SelProjectFiles
    {
        get { return _SelProjectFiles; }
        set { _SelProjectFiles = value; }
    }
    public List<ViewModel> ExportViews
    {
        get { return _ExportViews; }
        set { _ExportViews = value; }
    }
    public DirectoryInfo DiProj
    {
        get { return _DiProj; }
        set { _DiProj = value; }
    }
    public List<SolveItems> SolveItemsList
    {
        get { return _SolveItemsList; }
        set { _SolveItemsList = value; }
    }
    public SolveHandler Handler
    {
        get { return _Handler; }
        set { _Handler = value; }
    }
    public Autodesk.Revit.DB.SaveAsOptions Sao
    {
        get { return _Sao; }
        set { _Sao = value; }
    }
    public List<OptSel> OptSels
    {
        get { return _OptSels; }
        set { _OptSels = value; }
    }
    #endregion
}
