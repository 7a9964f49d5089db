/*
 * Keeps a history of solve runs as "SolveLog" elements under a "SolveHistory" root in one XML
 * file. UpdateSolveHistory appends one log built from a DTO and stamps its finish time and
 * duration at the moment of the call. GetSolveLogs reads every child of the root back into DTOs
 * and tolerates attributes that older files lack. PurgeSolveHistory replaces the whole file with a
 * given list sorted by start time, and builds each log with the private Build helpers. All reads
 * and writes go through the XML service, using the path given at construction.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Helpers;
using GarbeRen.DataIsolation.Interfaces;

namespace GarbeRen.DataIsolation.DAOs
{
    public class SolveHistoryRevitDao : ISolveHistoryRevitDao
    {
        private readonly string solveHistoryXmlPath;
        private readonly IGarbeRenXmlService garbeRenXmlService;

        #region Constructor 

        public SolveHistoryRevitDao(string solveHistoryXmlPath, IGarbeRenXmlService garbeRenXmlService)
        {
            this.solveHistoryXmlPath = solveHistoryXmlPath ?? throw new ArgumentNullException("solveHistoryXmlPath", "SolveHistoryXmlPath cannot be null.");
            this.garbeRenXmlService = garbeRenXmlService ?? throw new ArgumentNullException("garbeRenXmlService", "GarbeRenXmlService cannot be null.");
        }

        #endregion

        #region Constants

        /// <summary>
        /// The reader and both writers share these names. Renaming one changes the file format, and
        /// existing files would no longer read back.
        /// </summary>
        private const string solveHistoryElem = "SolveHistory";
        private const string solveLogElem = "SolveLog";
        private const string optSelsElem = "OptSels";
        private const string optSelElem = "OptSel";
        private const string revitFailureMessagesElem = "RevitFailureMessages";
        private const string garbeRenFailureMessagesElem = "GarbeRenFailureMessages";
        private const string failureMessageElem = "FailureMessage";
        private const string severityElem = "Severity";
        private const string defaultResolutionElem = "DefaultResolution";
        private const string descriptionElem = "Description";
        private const string failingElementsElem = "FailingElements";
        private const string additionalElementsElem = "AdditionalElements";
        private const string elementIdElem = "ElementId";
        private const string stackTraceElem = "StackTrace";
        private const string messageElem = "Message";
        private const string solveTypeAttr = "SolveType";
        private const string failedAttr = "Failed";
        private const string userAttr = "User";
        private const string startTimeAttr = "StartTime";
        private const string finishTimeAttr = "FinishTime";
        private const string solveTimeAttr = "SolveTime";
        private const string projectFileNameAttr = "ProjectFileName";
        private const string solvedFilePathAttr = "SolvedFilePath";
        private const string exportFBXAttr = "ExportFBX";
        private const string exportIFCAttr = "ExportIFC";
        private const string exportXRAYAttr = "ExportXRAY";
        private const string exportPDFAttr = "ExportPDF";
        private const string mirrorAttr = "Mirror";
        private const string executeSolveRoutinesAttr = "ExecuteSolveRoutines";
        private const string collectDetailsAttr = "CollectDetails";
        private const string optSetAttr = "OptSet";
       
        #endregion 

        #region Interface Implementation 

        public string getDatabaseIdentifier()
        {
            return solveHistoryXmlPath;
        }

        /// <summary>
        /// Unlike the writers, this does not check whether the file exists before loading it.
        /// </summary>
        public IList<SolveLogRevitDto> GetSolveLogs()
        {
            // Initialize the Solve Log List
            List<SolveLogRevitDto> slrl = new List<SolveLogRevitDto>();

            XDocument xdoc = garbeRenXmlService.GetXdoc(solveHistoryXmlPath);
            // Every child of the root is treated as a solve log, whatever its element name.
            var xelems = xdoc.Root.Elements();

            foreach (var xelem in xelems)
            {
                // construct the solve log
                SolveLogRevitDto sl = new SolveLogRevitDto(xelem.Attribute(solveTypeAttr).Value);
                // SolveType, Failed, User, StartTime, FinishTime, SolveTime and Mirror must be
                // present; a missing one makes Attribute return null and the read throws.
                sl.Failed = Convert.ToBoolean(xelem.Attribute(failedAttr).Value);
                sl.User = xelem.Attribute(userAttr).Value;
                // Convert.ToDateTime parses with the current culture. It reads both the text from
                // SolveHistoryUtils.FormatSolveLogDateTime and the XmlConvert form that a purge
                // writes, provided the culture can parse that text.
                sl.StartTime = Convert.ToDateTime(xelem.Attribute(startTimeAttr).Value);
                sl.FinishTime = Convert.ToDateTime(xelem.Attribute(finishTimeAttr).Value);
                // Both writers produce SolveTime through XAttribute's culture-independent
                // formatting, so parsing with InvariantCulture matches; "1.58" gives 1.58.
                sl.SolveTime = Convert.ToDouble(xelem.Attribute(solveTimeAttr).Value, CultureInfo.InvariantCulture);

                // added to older revit format, requires some null check 
                if (xelem.Attribute(projectFileNameAttr) != null) sl.ProjectFileName = xelem.Attribute(projectFileNameAttr).Value;
                if (xelem.Attribute(solvedFilePathAttr) != null) sl.SolvedFilePath = xelem.Attribute(solvedFilePathAttr).Value;
                if (xelem.Attribute(exportFBXAttr) != null) sl.ExportFBX = Convert.ToBoolean(xelem.Attribute(exportFBXAttr).Value);
                if (xelem.Attribute(exportIFCAttr) != null) sl.ExportIFC = Convert.ToBoolean(xelem.Attribute(exportIFCAttr).Value);
                if (xelem.Attribute(exportXRAYAttr) != null) sl.ExportXray = Convert.ToBoolean(xelem.Attribute(exportXRAYAttr).Value);
                // Mirror has no null check, unlike the attributes around it, so every stored log
                // must carry it.
                sl.Mirror = Convert.ToBoolean(xelem.Attribute(mirrorAttr).Value);
                if (xelem.Attribute(executeSolveRoutinesAttr) != null) sl.ExecuteRoutines = Convert.ToBoolean(xelem.Attribute(executeSolveRoutinesAttr).Value);
                if (xelem.Attribute(collectDetailsAttr) != null) sl.CollectDetails = Convert.ToBoolean(xelem.Attribute(collectDetailsAttr).Value);
                if (xelem.Attribute(exportPDFAttr) != null) sl.ExportPDF = Convert.ToBoolean(xelem.Attribute(exportPDFAttr).Value);
                if (xelem.Attribute(optSetAttr) != null)
                {
                    sl.OptionSet = xelem.Attribute(optSetAttr).Value;
                }

                // optional selection 
                XElement xelem2 = xelem.Element(optSelsElem);
                // OptSels is optional. The two failure-message containers read below are required,
                // and both writers always emit them.
                if (xelem2 != null)
                {
                    // construct the optional selection...
                    foreach (XElement xelem3 in xelem2.Elements())
                    {
                        // Only the option code survives a round trip; the other two constructor
                        // arguments are always "" and true.
                        OptSelDto optSel = new OptSelDto(xelem3.Value, "", true);
                        sl.SelectedOptions.Add(optSel);
                    }
                }

                // build the failure messages...
                XElement xelemfm = xelem.Element(revitFailureMessagesElem);
                // A log without a RevitFailureMessages element throws here, because Element
                // returns null.
                foreach (XElement xelemfm2 in xelemfm.Elements())
                {
                    FailureMessageModelDto fmm = new FailureMessageModelDto();
                    fmm.Severity = xelemfm2.Element(severityElem).Value;
                    fmm.DefaultResolution = xelemfm2.Element(defaultResolutionElem).Value;
                    fmm.Description = xelemfm2.Element(descriptionElem).Value;


                    XElement xelemFailedElems = xelemfm2.Element(failingElementsElem);
                    foreach (XElement xelemFailedElem in xelemFailedElems.Elements())
                    {
                        // Each ElementId text must parse as a 64-bit integer, or Convert throws
                        // and the whole read fails.
                        fmm.FailingElementIds.Add(Convert.ToInt64(xelemFailedElem.Value));
                    }

                    var xelemAddElems = xelemfm2.Element(additionalElementsElem);
                    foreach (var xelemAddElem in xelemAddElems.Elements())
                    {
                        Int64 addElem = Convert.ToInt64(xelemAddElem.Value);
                        fmm.AdditionalElementIds.Add(addElem);
                    }

                    sl.RevitFailureMessages.Add(fmm);
                }

                // build the GarbeRen failure messages...
                XElement xelemlsfm = xelem.Element(garbeRenFailureMessagesElem);
                // Each GarbeRen message must have both StackTrace and Message children.
                foreach (XElement xelemlsfm2 in xelemlsfm.Elements())
                {
                    FailureMessageDto fm = new FailureMessageDto();
                    fm.StackTrace = xelemlsfm2.Element(stackTraceElem).Value;
                    fm.Message = xelemlsfm2.Element(messageElem).Value;
                    sl.GarbeRenFailureMessages.Add(fm);
                }

                // add to the list....
                slrl.Add(sl);
            }

            return slrl;
        }

        /// <summary>
        /// Builds a new document from slgs alone, so any log not in the list is dropped from the
        /// file when it is saved. An empty list leaves just the empty root.
        /// </summary>
        public void PurgeSolveHistory(IList<SolveLogRevitDto> slgs)
        {

            XDocument xdoc = new XDocument(
                // create the xml declaration
                new XDeclaration("1.0", null, null)
            );

            xdoc.Add(new XElement(solveHistoryElem));
            // This sorting avoids partial ordering when DB file was merged manually but without re-sorted by start date
            var slgs_sort_by_stime = slgs.ToList().OrderBy(slTmp => slTmp.StartTime);
            // OrderBy is stable, so logs with equal start times keep their order from the list.
            foreach (SolveLogRevitDto sl in slgs_sort_by_stime)
            {
                xdoc.Root.Add(BuildPurgedSolveLogXElement(sl));
            }

            garbeRenXmlService.SaveXdoc(xdoc, solveHistoryXmlPath, false);
        }

        /// <summary>
        /// Unlike UpdateSolveHistory, which skips these optional attributes only when they are
        /// null, this skips them when they are null or empty.
        /// </summary>
        private static XElement BuildPurgedSolveLogXElement(SolveLogRevitDto sl)
        {
            XElement xelem1 = new XElement(solveLogElem);
            xelem1.Add(new XAttribute(failedAttr, sl.Failed));
            xelem1.Add(new XAttribute(userAttr, sl.User));
            // XAttribute formats a DateTime with XmlConvert's round-trip form, not
            // FormatSolveLogDateTime, so purged logs can hold time text in a different layout from
            // appended ones.
            xelem1.Add(new XAttribute(startTimeAttr, sl.StartTime));
            xelem1.Add(new XAttribute(finishTimeAttr, sl.FinishTime));
            xelem1.Add(new XAttribute(solveTimeAttr, sl.SolveTime));
            xelem1.Add(new XAttribute(solveTypeAttr, sl.SolveType));
            xelem1.Add(new XAttribute(mirrorAttr, sl.Mirror));
            xelem1.Add(new XAttribute(exportXRAYAttr, sl.ExportXray));
            xelem1.Add(new XAttribute(exportIFCAttr, sl.ExportIFC));
            if (!string.IsNullOrEmpty(sl.ProjectFileName))
                xelem1.Add(new XAttribute(projectFileNameAttr, sl.ProjectFileName));
            if (!string.IsNullOrEmpty(sl.SolvedFilePath))
                xelem1.Add(new XAttribute(solvedFilePathAttr, sl.SolvedFilePath));
            xelem1.Add(new XAttribute(exportFBXAttr, sl.ExportFBX));
            xelem1.Add(new XAttribute(executeSolveRoutinesAttr, sl.ExecuteRoutines));
            xelem1.Add(new XAttribute(collectDetailsAttr, sl.CollectDetails));
            xelem1.Add(new XAttribute(exportPDFAttr, sl.ExportPDF));
            if (!string.IsNullOrEmpty(sl.OptionSet)) xelem1.Add(new XAttribute(optSetAttr, sl.OptionSet));
            xelem1.Add(BuildOptSelsXElement(sl.SelectedOptions));
            xelem1.Add(BuildRevitFailureMessagesXElement(sl.RevitFailureMessages));
            xelem1.Add(BuildGarbeRenFailureMessagesXElement(sl.GarbeRenFailureMessages));
            return xelem1;
        }

        private static XElement BuildOptSelsXElement(IEnumerable<OptSelDto> selectedOptions)
        {
            XElement xelem1 = new XElement(optSelsElem);
            // Options are sorted by Code as in UpdateSolveHistory, so purged and appended logs
            // list options in the same order.
            foreach (var os in selectedOptions.OrderBy(osTmp => osTmp.Code).ToList())
            {
                XElement xelem2 = new XElement(optSelElem, os.Code);
                xelem1.Add(xelem2);
            }

            return xelem1;
        }

        private static XElement BuildRevitFailureMessagesXElement(IEnumerable<FailureMessageModelDto> messages)
        {
            XElement xelem1 = new XElement(revitFailureMessagesElem);
            foreach (FailureMessageModelDto fm in messages)
            {
                xelem1.Add(BuildRevitFailureMessageXElement(fm));
            }

            return xelem1;
        }

        private static XElement BuildRevitFailureMessageXElement(FailureMessageModelDto fm)
        {
            // construct the failure message
            XElement xelem1 = new XElement(failureMessageElem);
            xelem1.Add(new XElement(severityElem, fm.Severity.ToString()));
            xelem1.Add(new XElement(defaultResolutionElem, fm.DefaultResolution));
            xelem1.Add(new XElement(descriptionElem, fm.Description));
            xelem1.Add(BuildElementIdsXElement(failingElementsElem, fm.FailingElementIds));
            xelem1.Add(BuildElementIdsXElement(additionalElementsElem, fm.AdditionalElementIds));
            return xelem1;
        }

        /// <summary>
        /// Shared by the failing and additional lists. An empty sequence still produces the
        /// container element that GetSolveLogs requires.
        /// </summary>
        private static XElement BuildElementIdsXElement(string containerElemName, IEnumerable<Int64> elementIds)
        {
            XElement xelem1 = new XElement(containerElemName);
            foreach (Int64 id in elementIds)
            {
                xelem1.Add(new XElement(elementIdElem, id));
            }

            return xelem1;
        }

        /// <summary>
        /// The container is written even when there are no messages, because GetSolveLogs expects
        /// it on every log.
        /// </summary>
        private static XElement BuildGarbeRenFailureMessagesXElement(IEnumerable<FailureMessageDto> messages)
        {
            
            XElement xelem1 = new XElement(garbeRenFailureMessagesElem);
            foreach (FailureMessageDto fm in messages)
            {
                XElement xelem2 = new XElement(failureMessageElem);
                xelem2.Add(new XElement(stackTraceElem, fm.StackTrace));
                xelem2.Add(new XElement(messageElem, fm.Message));
                xelem1.Add(xelem2);
            }

            return xelem1;
        }

        /// <summary>
        /// Loads the whole history, appends one log and rewrites the file, so the work per call
        /// grows with the size of the history.
        /// </summary>
        public void UpdateSolveHistory(SolveLogRevitDto slg)
        {
            // load from xml via file.....
            XDocument xdoc = null;
            // When the file is missing, a new document with only the root is created, so the first
            // call creates the file on save.
            if (System.IO.File.Exists(solveHistoryXmlPath))
            {
                xdoc = garbeRenXmlService.GetXdoc(solveHistoryXmlPath);
            }
            else
            {
                xdoc = new XDocument(
                    // create the xml declaration
                    new XDeclaration("1.0", null, null)
                );

                // create the root node
                xdoc.Add(new XElement(solveHistoryElem));
            }

            // log the solve history.....
            XElement xelem1 = new XElement(solveLogElem);
            xelem1.Add(new XAttribute(failedAttr, slg.Failed));
            if (slg.ProjectFileName != null) xelem1.Add(new XAttribute(projectFileNameAttr, slg.ProjectFileName));
            if (slg.SolvedFilePath != null) xelem1.Add(new XAttribute(solvedFilePathAttr, slg.SolvedFilePath));
            xelem1.Add(new XAttribute(userAttr, slg.User));
          
            xelem1.Add(new XAttribute(startTimeAttr, SolveHistoryUtils.FormatSolveLogDateTime(slg.StartTime)));
            // The finish time is the local clock at the moment of logging, not a value from the
            // DTO.
            DateTime localFinishTime = DateTime.Now;
            // Elapsed is used when the DTO supplies it; otherwise the duration is the time from
            // StartTime to now.
            TimeSpan elapseTime = slg.Elapsed ?? localFinishTime - slg.StartTime;
            // A negative duration, such as a StartTime later than now, is stored as zero.
            if (elapseTime < TimeSpan.Zero) elapseTime = TimeSpan.Zero;
            xelem1.Add(new XAttribute(finishTimeAttr, SolveHistoryUtils.FormatSolveLogDateTime(localFinishTime)));
            // The duration is stored in minutes, rounded to two places: 95 seconds is 1.5833
            // minutes, stored as 1.58.
            xelem1.Add(new XAttribute(solveTimeAttr, Math.Round(elapseTime.TotalMinutes, 2)));
               
            // The solve type is stored as its integer value.
            xelem1.Add(new XAttribute(solveTypeAttr, Convert.ToInt32(slg.SolveType)));
            xelem1.Add(new XAttribute(exportFBXAttr, slg.ExportFBX));
            xelem1.Add(new XAttribute(exportIFCAttr, slg.ExportIFC));
            xelem1.Add(new XAttribute(exportXRAYAttr, slg.ExportXray));
            xelem1.Add(new XAttribute(mirrorAttr, slg.Mirror));
            xelem1.Add(new XAttribute(collectDetailsAttr, slg.CollectDetails));
            xelem1.Add(new XAttribute(executeSolveRoutinesAttr, slg.ExecuteRoutines));
            xelem1.Add(new XAttribute(exportPDFAttr, slg.ExportPDF));
            if (slg.OptionSet != null) xelem1.Add(new XAttribute(optSetAttr, slg.OptionSet));

            // log the option selections...
            var xelem2 = new XElement(optSelsElem);
            foreach (OptSelDto os in slg.SelectedOptions.OrderBy(osTmp => osTmp.Code).ToList())
            {
                XElement xelem3 = new XElement(optSelElem, os.Code);
                xelem2.Add(xelem3);
            }
            xelem1.Add(xelem2);

            // log the failure messages....
            XElement xelem4 = new XElement(revitFailureMessagesElem);
            // The cleaning in this loop is written back into the caller's DTO, so the same object
            // holds the cleaned description after the call.
            foreach (FailureMessageModelDto fmm in slg.RevitFailureMessages)
            {
                // removes any unexpected characters from the description collected, this was causing an XML error once revit API added a path with an odd character
                fmm.Description = SolveHistoryUtils.RemoveInvalidXmlChars(fmm.Description);

                // construct the failure message
                XElement xelem5 = new XElement(failureMessageElem);
                xelem5.Add(new XElement(severityElem, fmm.Severity.ToString()));
                xelem5.Add(new XElement(defaultResolutionElem, fmm.DefaultResolution));
                xelem5.Add(new XElement(descriptionElem, fmm.Description));
                XElement xelem6 = new XElement(failingElementsElem);
                foreach (long fei in fmm.FailingElementIds)
                {
                    xelem6.Add(new XElement(elementIdElem, fei));
                }
                xelem5.Add(xelem6);
                XElement xelem7 = new XElement(additionalElementsElem);
                foreach (long fei in fmm.AdditionalElementIds)
                {
                    xelem7.Add(new XElement(elementIdElem, fei));
                }
                xelem5.Add(xelem7);
                xelem4.Add(xelem5);
            }
            xelem1.Add(xelem4);
            XElement xelem8 = new XElement(garbeRenFailureMessagesElem);
            foreach (FailureMessageDto lsfm in slg.GarbeRenFailureMessages)
            {
                XElement xelem9 = new XElement(failureMessageElem);
                xelem9.Add(new XElement(stackTraceElem, lsfm.StackTrace));
                xelem9.Add(new XElement(messageElem, lsfm.Message));
                xelem8.Add(xelem9);
            }
            xelem1.Add(xelem8);
            // New logs go at the end of the root, so the file is in append order until a purge
            // sorts it by start time.
            xdoc.Root.Add(xelem1);

            // save to sol xml...
            garbeRenXmlService.SaveXdoc(xdoc, solveHistoryXmlPath, false);
        }
        #endregion
    }
}
