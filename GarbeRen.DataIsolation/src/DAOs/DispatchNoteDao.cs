/*
 * Reads and writes job dispatch notes as XML files at one path, building a fresh XDocument on each
 * call. The writer methods build a GarbeRenDispatchNote root, or a root named by the caller for
 * the job file, and save it over whatever is at Path. FailJob and AddJobFileElement load the saved
 * note, change it in place and save it back. GetDispatchNote checks the root's identity
 * attributes, then branches on JobType to rebuild a DispatchNoteDto, returning null for anything
 * it cannot accept. The methods that touch the file use Path as it stands at call time, so setting
 * Path sends later calls to another file.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Xml.Linq;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.DataIsolation.DTOs;
using static GarbeRen.DataIsolation.Enums;

namespace GarbeRen.DataIsolation.DAOs
{
    /// <summary>
    /// No document is cached between calls. Each method rebuilds or reloads its XDocument, so a
    /// change saved through one instance is seen by any other instance that has the same Path.
    /// </summary>
    public class DispatchNoteDao : IDispatchNoteDao, IDataAccessObject
    {
        /// <summary>
        /// Receives the master set's GarbeRenFile path and an OptSetDto that carries only a code
        /// and an empty name. GetDispatchNote expects a filled option set back, then overwrites its
        /// Code with the code stored in the note.
        /// </summary>
        public delegate OptSetDto GetOptSetDelegate(string xmlPath, OptSetDto optSet);

        /// <summary>
        /// Injected resolver used only by GetDispatchNote when it rebuilds master-set solve items;
        /// no other method calls it.
        /// </summary>
        private readonly GetOptSetDelegate GetOptSet;
        /// <summary>
        /// Target file for every load and save in this class; getDatabaseIdentifier hands it back
        /// unchanged as the object's identifier.
        /// </summary>
        public string Path { get; set; }

        /// <summary>
        /// Stores both values without checking them, and touches no file. A path that does not
        /// exist yet is fine for the Create methods, but the methods that call XDocument.Load throw
        /// on it until a note has been saved there.
        /// </summary>
        public DispatchNoteDao(string path, GetOptSetDelegate getOptSet)
        {
            Path = path;
            GetOptSet = getOptSet;
        }

        /// <summary>
        /// Writes a GarbeRen-sourced lot note, with Source fixed to "GarbeRen"; GetDispatchNote
        /// uses that value to require a Job element. Only CreatedBy has a fallback, the current
        /// user name. Other strings are passed as they are, and LINQ to XML rejects a null
        /// attribute value, so JobName, JobNumber, NotifyEmailAddress and PullLocation must be
        /// non-null here.
        /// </summary>
        public void CreateLotDispatchNote(DispatchNoteDto dto)
        {
            // The declaration carries only the version; encoding and standalone are left unset.
            XDocument xdocDispatchNote = new XDocument(new XDeclaration("1.0", null, null));
            // XAttribute stores enum values by name and bools as lowercase "true"/"false".
            // GetDispatchNote parses exactly these forms back with Enum.TryParse and
            // bool.TryParse.
            XElement xelmGarbeRenDispatchNode = new XElement("GarbeRenDispatchNote",
                new XAttribute("IsRevit", dto.IsRevitJob),
                new XAttribute("Source", "GarbeRen"),
                new XAttribute("JobId", dto.JobId),
                new XAttribute("JobName", dto.JobName),
                new XAttribute("JobNumber", dto.JobNumber),
                new XAttribute("JobType", dto.JobType),
                new XAttribute("JobPriority", dto.JobPriority),
                new XAttribute("ExportFBX", dto.ExportFBX),
                new XAttribute("ExportIFC", dto.ExportIFC),
                new XAttribute("ExportXray", dto.ExportXray),
                new XAttribute("CloudModel", dto.CloudModel),
                new XAttribute("MirrorPlan", dto.MirrorPlan),
                new XAttribute("CollectDetails", dto.CollectDetails),
                new XAttribute("NotifyEmailAddress", dto.NotifyEmailAddress),
                new XAttribute("PullLocation", dto.PullLocation),
                new XAttribute("CreatedBy", dto.CreatedBy ?? Environment.UserName));

            // FileLocations is added even when it ends up empty, because the lot branch of
            // GetDispatchNote returns null for a note that lacks it.
            XElement xelmFileLocations = new XElement("FileLocations");
            // The Job element is written only for a job file with a path; GetDispatchNote rejects
            // a GarbeRen lot note without it, so an empty path here produces a note that will not
            // load.
            if (!string.IsNullOrEmpty(dto.JobFile.FullName))
            {
                // The full path is stored as element text. AddJobFileElement later replaces this
                // same text, and GetDispatchNote turns it back into a FileInfo that must exist.
                XElement xelmPullFile = new XElement("Job", dto.JobFile.FullName);
                xelmFileLocations.Add(xelmPullFile);
            }

            xelmGarbeRenDispatchNode.Add(xelmFileLocations);
            xdocDispatchNote.Add(xelmGarbeRenDispatchNode);

            // Save replaces any existing file at Path, so re-creating a note discards the Failed
            // count and the messages that FailJob had added.
            xdocDispatchNote.Save(Path);
        }

        /// <summary>
        /// Writes a multifamily note: job-wide settings become root attributes, and each unit
        /// becomes one Unit child under Units. Unlike the lot writer, most string fields fall back
        /// to an empty string, so a null DTO string reads back as "" instead of making the write
        /// throw.
        /// </summary>
        public void CreateMultifamilyDispatchNote(DispatchNoteDto dto)
        {
            XDocument xdocDispatchNote = new XDocument(new XDeclaration("1.0", null, null));
            // Each attribute here has a matching read in the multifamily branch of
            // GetDispatchNote, so adding a field means a write here and a read there.
            XElement xelmDispatchNote = new XElement("GarbeRenDispatchNote",
                new XAttribute("IsRevit", dto.IsRevitJob),
                new XAttribute("Source", "GarbeRen"),
                new XAttribute("JobId", dto.JobId),
                new XAttribute("JobType", dto.JobType),
                new XAttribute("JobPriority", dto.JobPriority),
                new XAttribute("AssemblyTemplate", dto.AssemblyTemplate ?? string.Empty),
                new XAttribute("IsAutoAssemble", dto.IsAutoAssemble),
                new XAttribute("NotifyEmailAddress", dto.NotifyEmailAddress ?? string.Empty),
                new XAttribute("CreatedBy", dto.CreatedBy ?? Environment.UserName),
                new XAttribute("JobName", dto.JobName ?? string.Empty),
                new XAttribute("JobLocation", dto.JobLocation ?? string.Empty),
                new XAttribute("OutputLocation", dto.OutputLocation ?? string.Empty),
                new XAttribute("OutputName", dto.OutputName ?? string.Empty),
                new XAttribute("IsOutPutLocationCustom", dto.IsOutPutLocationCustom),
                new XAttribute("IsOutPutNameCustom", dto.IsOutPutNameCustom),
                new XAttribute("ClientName", dto.ClientName ?? string.Empty),
                new XAttribute("ProjectAddress", dto.ProjectAddress ?? string.Empty),
                new XAttribute("Subdivision", dto.Subdivision ?? string.Empty),
                new XAttribute("LotNumber", dto.LotNumber ?? string.Empty),
                new XAttribute("IsDWF", dto.IsDWF),
                new XAttribute("IsDWFx", dto.IsDWFx),
                new XAttribute("IsPDF", dto.IsPDF),
                new XAttribute("IsSolveOnLspRemote", dto.IsSolveOnLspRemote),
                new XAttribute("IsJobPriorityHigh", dto.IsJobPriorityHigh),
                new XAttribute("ExportFBX", dto.ExportFBX),
                new XAttribute("ExportIFC", dto.ExportIFC),
                new XAttribute("ExportXray", dto.ExportXray),
                new XAttribute("ExecuteRoutines", dto.ExecuteRoutines),
                new XAttribute("CloudModel", dto.CloudModel));

            // Units is written even with no units. A null MultifamilyUnits list yields an empty
            // element, which reads back as an empty unit list.
            XElement xelmUnits = new XElement("Units");
            if (dto.MultifamilyUnits != null)
            {
                foreach (var unit in dto.MultifamilyUnits)
                {
                    // Units are written in list order, and the reader rebuilds them in the same
                    // order.
                    xelmUnits.Add(BuildUnitElement(unit));
                }
            }

            xelmDispatchNote.Add(xelmUnits);
            xdocDispatchNote.Add(xelmDispatchNote);
            xdocDispatchNote.Save(Path);
        }

        /// <summary>
        /// Serialises one unit as attributes plus three nested lists. Several XML names differ from
        /// the DTO properties: Number for UnitNumber, IsMirror for IsMirrorProject, and
        /// FrontBackOffset and VerticalOffset for the two offset properties. The reader in
        /// GetDispatchNote uses these XML names, so both sides must change together.
        /// </summary>
        private static XElement BuildUnitElement(MultifamilyUnitDto unit)
        {
            // UnitNumber has no fallback. On read it is parsed as an int, and 0 is used when it
            // does not parse.
            XElement xelmUnit = new XElement("Unit",
                new XAttribute("Number", unit.UnitNumber),
                new XAttribute("Title", unit.UnitTitle ?? string.Empty),
                new XAttribute("SourceFile", unit.SourceFile ?? string.Empty),
                new XAttribute("ProjectFile", unit.ProjectFile ?? string.Empty),
                new XAttribute("IsMirror", unit.IsMirrorProject),
                new XAttribute("IsUsePreviouslySolvedProject", unit.IsUsePreviouslySolvedProject),
                new XAttribute("IsSolveRoutines", unit.IsSolveRoutines),
                new XAttribute("ExportFBX", unit.ExportFBX),
                new XAttribute("ExportIFC", unit.ExportIFC),
                new XAttribute("ExportXray", unit.ExportXray),
                new XAttribute("IsDWF", unit.IsDWF),
                new XAttribute("IsDWFx", unit.IsDWFx),
                new XAttribute("IsPDF", unit.IsPDF),
                new XAttribute("IsUploadToCloud", unit.IsUploadToCloud),
                new XAttribute("JobLocation", unit.JobLocation ?? string.Empty),
                new XAttribute("JobName", unit.JobName ?? string.Empty),
                new XAttribute("OutputLocation", unit.OutputLocation ?? string.Empty),
                new XAttribute("OutputName", unit.OutputName ?? string.Empty),
                new XAttribute("IsOutPutLocationCustom", unit.IsOutPutLocationCustom),
                new XAttribute("IsOutPutNameCustom", unit.IsOutPutNameCustom),
                new XAttribute("IsUseGeneralSettingsForPublishSection", unit.IsUseGeneralSettingsForPublishSection),
                new XAttribute("IsUseGeneralSettingsForJobSection", unit.IsUseGeneralSettingsForJobSection),
                new XAttribute("ClientName", unit.ClientName ?? string.Empty),
                new XAttribute("ProjectAddress", unit.ProjectAddress ?? string.Empty),
                new XAttribute("Subdivision", unit.Subdivision ?? string.Empty),
                new XAttribute("LotNumber", unit.LotNumber ?? string.Empty),
                new XAttribute("FrontBackOffset", unit.FrontBackUnitOffset ?? string.Empty),
                new XAttribute("VerticalOffset", unit.VerticalUnitOffset ?? string.Empty));

            // All three child lists are always present, each possibly empty, and their element
            // names match what the unit reader looks for.
            xelmUnit.Add(BuildNameListElement("SelectedOptGroups", "OptGroup", unit.SelectedOptGroups));
            xelmUnit.Add(BuildNameListElement("SelectedOptPackageGroups", "OptPackageGroup", unit.SelectedOptPackageGroups));
            xelmUnit.Add(BuildOptSelListElement(unit.SelectedOptSels));

            return xelmUnit;
        }

        /// <summary>
        /// Wraps each name in an item element with a Name attribute. For example
        /// ("SelectedOptGroups", "OptGroup", ["A", "B"]) gives two OptGroup children named A and B.
        /// A null list yields an empty container. A null name in the list would be rejected by
        /// XAttribute, and on read, items without a Name are skipped.
        /// </summary>
        private static XElement BuildNameListElement(string containerName, string itemName, IEnumerable<string> names)
        {
            XElement container = new XElement(containerName);
            if (names != null)
            {
                foreach (var name in names)
                {
                    container.Add(new XElement(itemName, new XAttribute("Name", name)));
                }
            }
            return container;
        }

        /// <summary>
        /// Writes each option selection as an OptSel with a Code and a Name, turning null into
        /// empty strings. An empty Code written here is dropped again on read, because the reader
        /// skips OptSel entries whose Code is null or empty.
        /// </summary>
        private static XElement BuildOptSelListElement(IEnumerable<MultifamilyOptSelDto> optSels)
        {
            XElement container = new XElement("SelectedOptSels");
            if (optSels != null)
            {
                foreach (var optSel in optSels)
                {
                    container.Add(new XElement("OptSel",
                        new XAttribute("Code", optSel.Code ?? string.Empty),
                        new XAttribute("Name", optSel.Name ?? string.Empty)));
                }
            }
            return container;
        }

        /// <summary>
        /// Writes a master-set note with its solve list: one SolveItem per entry, pairing an option
        /// set code with a project file path. GarbeRenFile and SolveItems are always written, and
        /// GetDispatchNote needs both for a detailed read. IsRevit is not written, so the reader
        /// treats the note as non-Revit.
        /// </summary>
        public void CreateMasterSetDispatchNote(DispatchNoteDto dto)
        {
            XDocument xdocDispatchNote = new XDocument(new XDeclaration("1.0", null, null));
            // Source, JobType and JobPriority are written as enum names, the form GetDispatchNote
            // parses. GarbeRenFile is stored as a full path and must be set on the DTO.
            XElement xelmGarbeRenDispatchNode = new XElement("GarbeRenDispatchNote",
                new XAttribute("Source", dto.Source.ToString()),
                new XAttribute("JobId", dto.JobId),
                new XAttribute("JobName", dto.JobName),
                new XAttribute("JobType", dto.JobType.ToString()),
                new XAttribute("JobPriority", dto.JobPriority.ToString()),
                new XAttribute("MirrorPlan", dto.MirrorPlan),
                new XAttribute("GarbeRenFile", dto.GarbeRenFile.FullName));
            XElement xelmSolverItems = new XElement("SolveItems");
            if (dto.SolveItems != null)
            {
                foreach (SolveItemDto si in dto.SolveItems)
                {
                    // The code is written as the DTO holds it, including any "M-" prefix. The
                    // reader strips that prefix only for its lookup.
                    XElement xelmSolveItem = new XElement("SolveItem",
                        new XAttribute("OptionSet", si.OptSet.Code),
                        new XAttribute("ProjectFile", si.SourceFile.FilePath));
                    xelmSolverItems.Add(xelmSolveItem);
                }
            }
            // SolveItems is added even when the list is null, so a detailed read finds the element
            // and returns an empty solve list instead of null.
            xelmGarbeRenDispatchNode.Add(xelmSolverItems);
            xdocDispatchNote.Add(xelmGarbeRenDispatchNode);

            xdocDispatchNote.Save(Path);
        }

        /// <summary>
        /// Records one more failed attempt on the note already saved at Path. It bumps the Failed
        /// counter on the root, appends the message under FailedMessages and saves. GetDispatchNote
        /// reads these back as NumFailed and FailureMessages.
        /// </summary>
        public void FailJob(string msg)
        {
            // Load throws if no file exists at Path, so this works only on a note that has already
            // been saved.
            XDocument doc = XDocument.Load(Path);

            XElement root = doc.Root;
            if (root != null)
            {
                XAttribute attFailed = root.Attribute("Failed");

                // The counter is stored as text; when the attribute is absent, counting starts at
                // 1.
                if (attFailed == null)
                {
                    attFailed = new XAttribute("Failed", "1");
                    root.Add(attFailed);
                }
                else
                {
                    if (string.IsNullOrEmpty(attFailed.Value))
                    {
                        attFailed.Value = "1";
                    }
                    else if (int.TryParse(attFailed.Value, out int numAttempted))
                    {
                        // A numeric value is incremented, so "2" becomes "3".
                        attFailed.Value = (numAttempted + 1).ToString();
                    }
                    else
                    {
                        // Text that is not an integer, such as "yes", resets the count to 1
                        // instead of failing the call.
                        attFailed.Value = "1";
                    }
                }

                // FailedMessages is created on the first failure and reused afterwards, so
                // messages build up in call order.
                XElement xelmFailedMessages = root.Element("FailedMessages");
                if (xelmFailedMessages == null)
                {
                    xelmFailedMessages = new XElement("FailedMessages");
                    root.Add(xelmFailedMessages);
                }

                // The message becomes element text. XML-special characters are escaped on save and
                // come back unchanged as the element value.
                xelmFailedMessages.Add(new XElement("FailedMessage", msg));

                // The counter and the message are saved together in one write.
                doc.Save(Path);
            }
        }

        /// <summary>
        /// Loads the note and saves it again with the same content. The write itself updates the
        /// file's last-write time.
        /// </summary>
        public void UpdateModifiedDate()
        {
            XDocument doc = XDocument.Load(Path);
            doc.Save(Path);
        }


        /// <summary>
        /// Writes a job file rather than a dispatch note, under a root element named by the caller.
        /// GetDispatchNote returns null for such a file because its root is not
        /// GarbeRenDispatchNote. It copies the job identity and export flags from the DTO. Each
        /// line of JobOptionsFile becomes an Option element, and each line of JobDetailsFile, when
        /// that file exists, becomes a Detail.
        /// </summary>
        public void CreateJobFile(DispatchNoteDto dn, string jobRootElemName)
        {
            XDocument xmlJobFile = new XDocument(new XDeclaration("1.0", null, null));

            // The root name comes from the caller and must be a valid XML name, or constructing
            // the element throws.
            XElement xelmRoot = new XElement(jobRootElemName);
            xelmRoot.Add(new XAttribute("JobId", dn.JobId));
            xelmRoot.Add(new XAttribute("JobName", dn.JobName));
            xelmRoot.Add(new XAttribute("JobNumber", dn.JobNumber));
            xelmRoot.Add(new XAttribute("JobType", dn.JobType));
            xelmRoot.Add(new XAttribute("ExportFBX", dn.ExportFBX));
            xelmRoot.Add(new XAttribute("ExportIFC", dn.ExportIFC));
            xelmRoot.Add(new XAttribute("ExportXray", dn.ExportXray));
            xelmRoot.Add(new XAttribute("CloudModel", dn.CloudModel));

            // MirrorPlan comes from the options file, not the DTO: it starts false, and only an
            // option line reading mirror sets it.
            xelmRoot.Add(new XAttribute("MirrorPlan", false));

            XElement xmlOptions = new XElement("Options");
            // JobOptionsFile is required. It is dereferenced and read without an existence check,
            // so a null or absent file makes the call throw before anything is saved.
            var optionLines = System.IO.File.ReadAllLines(dn.JobOptionsFile.FullName);
            foreach (var option in optionLines)
            {
                xmlOptions.Add(new XElement("Option", option));
                // The match ignores surrounding spaces and case, so "  Mirror " sets MirrorPlan.
                // The line is still kept as an Option with its text as written.
                if (option.Trim().ToLower() == "mirror")
                {
                    xelmRoot.SetAttributeValue("MirrorPlan", true);
                }
            }
            xelmRoot.Add(xmlOptions);

            XElement xmlProjectDetails = new XElement("ProjectDetails");
            // The details file is optional: when it is null or does not exist, ProjectDetails is
            // written empty.
            if (dn.JobDetailsFile != null && dn.JobDetailsFile.Exists)
            {
                var actualDetailLines = System.IO.File.ReadAllLines(dn.JobDetailsFile.FullName);
                foreach (var line in actualDetailLines)
                {
                    XElement xmlDetail = new XElement("Detail");
                    xmlDetail.Add(new XAttribute("Category", "Job Details"));
                    // The split makes at most two parts, so any further '=' stays in the value.
                    // "Area=1200=net" gives Name "Area" and Value "1200=net". A line with no '='
                    // gets a Name and no Value attribute.
                    string[] detailNameVal = line.Split(new char[] { '=' }, 2);
                    xmlDetail.Add(new XAttribute("Name", detailNameVal[0]));
                    if (detailNameVal.Length > 1)
                        xmlDetail.Add(new XAttribute("Value", detailNameVal[1]));
                    xmlProjectDetails.Add(xmlDetail);
                }
            }
            xelmRoot.Add(xmlProjectDetails);

            xmlJobFile.Add(xelmRoot);

            // Save overwrites Path, so this shares one file slot with any note the same instance
            // writes.
            xmlJobFile.Save(Path);
        }

        /// <summary>
        /// Rebuilds a DispatchNoteDto from the note at Path. It returns null when the root is not
        /// GarbeRenDispatchNote, when JobId is absent or empty, when JobType or Source does not
        /// name an enum value, or when a branch's required parts are absent. Shared attributes are
        /// parsed first, then JobType decides which fields are filled. GetDetails matters only for
        /// non-Revit master sets, where it turns on the solve item lookup through GetOptSet.
        /// </summary>
        public DispatchNoteDto GetDispatchNote(bool GetDetails)
        {
            XDocument doc = XDocument.Load(Path);
            XElement root = doc.Root;
            // A job file written by CreateJobFile has a different root name and is rejected here.
            if (root == null || root.Name != "GarbeRenDispatchNote")
            {
                return null; // not a dispatch note file
            }
            XAttribute attId = root.Attribute("JobId");
            if (attId == null || string.IsNullOrEmpty(attId.Value))
            {
                return null;
            }
            string jobId = attId.Value;
            // Optional strings read back as empty, not null, when their attribute is absent.
            string jobName = root.Attribute("JobName")?.Value ?? string.Empty;
            string jobNumber = root.Attribute("JobNumber")?.Value ?? string.Empty;

            XAttribute attType = root.Attribute("JobType");
            // This Enum.TryParse overload is case-sensitive and also accepts numeric text. "Lot"
            // and the enum's number both pass, while "lot" makes the method return null.
            if (attType == null || !Enum.TryParse(attType.Value, out JobType jobType))
            {
                return null;
            }

            XAttribute attPriority = root.Attribute("JobPriority");
            // Normal is used when the attribute is absent.
            JobPriority jobPriority = JobPriority.Normal;
            if (attPriority != null)
            {
                Enum.TryParse(attPriority.Value, out jobPriority);
            }

            XAttribute attSource = root.Attribute("Source");
            // Source is required. The writers here store it as an enum name, and the lot branch
            // later compares the raw text against JobSource names.
            if (attSource == null || !Enum.TryParse(attSource.Value, out JobSource source))
            {
                return null;
            }

            // PullLocation is returned only by the lot branch.
            string pullLocation = root.Attribute("PullLocation")?.Value ?? string.Empty;
            bool exportFBX = false;
            bool exportIFC = false;
            bool exportXray = false;
            bool cloudModel = false;
            bool mirror = false;
            bool executeRoutines = false;
            bool collectDetails = false;
            bool exportPDF = false;
            // bool.TryParse accepts "true"/"false" in any case. An absent attribute passes null
            // and leaves the flag false.
            bool.TryParse(root.Attribute("ExportFBX")?.Value, out exportFBX);
            bool.TryParse(root.Attribute("ExportIFC")?.Value, out exportIFC);
            bool.TryParse(root.Attribute("ExportXray")?.Value, out exportXray);
            bool.TryParse(root.Attribute("CloudModel")?.Value, out cloudModel);
            bool.TryParse(root.Attribute("MirrorPlan")?.Value, out mirror);
            bool.TryParse(root.Attribute("ExecuteRoutines")?.Value, out executeRoutines);
            bool.TryParse(root.Attribute("CollectDetails")?.Value, out collectDetails);
            // ExportPDF is written by CreateDispatchNote and returned only for master sets.
            bool.TryParse(root.Attribute("ExportPDF")?.Value, out exportPDF);

            string notifyEmailAddress = root.Attribute("NotifyEmailAddress")?.Value ?? string.Empty;

            // CreatedBy is empty when absent. The lot and multifamily writers fill it from the
            // current user name when the DTO has none.
            string createdBy = root.Attribute("CreatedBy")?.Value ?? string.Empty;


            var numAttempted = 0;
            // Failed holds the attempt count kept by FailJob; absent or non-numeric text reads as
            // 0.
            int.TryParse(root.Attribute("Failed")?.Value, out numAttempted);
            // Messages are collected once and copied into a fresh collection for whichever DTO is
            // returned.
            var failureMessages = new ObservableCollection<FailureMessageDto>();
            var xelmFailedMessages = root.Element("FailedMessages");
            if (xelmFailedMessages != null)
            {
                // Every child counts as a message whatever its element name. No stack trace is
                // stored in the file, so that field reads back empty.
                foreach (var message in xelmFailedMessages.Elements())
                {
                    failureMessages.Add(new FailureMessageDto { StackTrace = string.Empty, Message = message.Value });
                }
            }

            bool isRevitJob = false;
            // IsRevit reads as false when absent, which is the case for notes from
            // CreateMasterSetDispatchNote.
            bool.TryParse(root.Attribute("IsRevit")?.Value, out isRevitJob);

            // Lot branch: the job file is resolved either from an explicit Job element or, for
            // Pipeline notes, from the options file named under FileLocations.
            if (jobType == JobType.Lot)
            {
                // FileLocations is required for every lot note, whatever its source.
                var locations = root.Element("FileLocations");
                if (locations == null)
                {
                    return null;
                }
                // These stay null unless the path chosen below sets them; an explicit Job element
                // sets only the job file and its directory.
                DirectoryInfo jobDirectory = null;
                FileInfo jobfile = null;
                FileInfo optionsFile = null;
                FileInfo detailsFile = null;
                var xelmJob = locations.Element("Job");
                if (xelmJob == null)
                {
                    // GarbeRen-sourced lot notes must name their job file, so a missing Job element
                    // rejects the note.
                    if (attSource.Value == JobSource.GarbeRen.ToString())
                    {
                        return null;
                    }
                    // Pipeline lot notes must name an options file that exists. The job file path
                    // is then built from the options file's folder and the job id, and unlike an
                    // explicit Job path it is not checked for existence.
                    if (attSource.Value == JobSource.Pipeline.ToString())
                    {
                        var xelmOptions = locations.Element("JobOptions");
                        if (xelmOptions == null)
                        {
                            return null;
                        }
                        // The options path is the element text, and it is checked for existence
                        // before it is used.
                        optionsFile = new FileInfo(xelmOptions.Value);
                        if (!optionsFile.Exists)
                        {
                            return null;
                        }
                        // JobInfo is optional, and its file is not checked for existence.
                        var xelmDetails = locations.Element("JobInfo");
                        if (xelmDetails != null)
                        {
                            detailsFile = new FileInfo(xelmDetails.Value);
                        }
                        string projNameSuffix = string.Empty;
                        jobfile = new FileInfo(System.IO.Path.Combine(optionsFile.Directory.FullName, projNameSuffix + jobId + ".xml"));
                    }
                }
                else
                {
                    // An explicit Job path must point at an existing file, otherwise the note is
                    // rejected.
                    jobfile = new FileInfo(xelmJob.Value);
                    if (!jobfile.Exists)
                    {
                        return null;
                    }
                }

                // For a source other than GarbeRen or Pipeline with no Job element, jobfile is
                // still null here and this dereference throws.
                jobDirectory = jobfile.Directory;

                // ExecuteRoutines and ExportPDF are not returned for lot notes.
                return new DispatchNoteDto
                {
                    JobId = jobId,
                    JobName = jobName,
                    JobNumber = jobNumber,
                    JobType = jobType,
                    JobPriority = jobPriority,
                    Source = source,
                    IsRevitJob = isRevitJob,
                    DispatchNoteFile = new FileInfo(Path),
                    JobDirectory = jobDirectory,
                    JobFile = jobfile,
                    JobOptionsFile = optionsFile,
                    JobDetailsFile = detailsFile,
                    ExportFBX = exportFBX,
                    ExportIFC = exportIFC,
                    ExportXray = exportXray,
                    CloudModel = cloudModel,
                    MirrorPlan = mirror,
                    CollectDetails = collectDetails,
                    NotifyEmailAddress = notifyEmailAddress,
                    PullLocation = pullLocation,
                    NumFailed = numAttempted,
                    FailureMessages = new ObservableCollection<FailureMessageDto>(failureMessages),
                    CreatedBy = createdBy,
                    DateCreated = new FileInfo(Path).CreationTime.ToString("G")
                };
            }
            else if (jobType == JobType.MasterSet || jobType == JobType.QcMasterSet)
            {
                // Master-set and QC master-set notes share this branch.
                DispatchNoteDto d = new DispatchNoteDto
                {
                    JobId = jobId,
                    JobName = jobName,
                    JobType = jobType,
                    JobPriority = jobPriority,
                    Source = source,
                    IsRevitJob = isRevitJob,
                    DispatchNoteFile = new FileInfo(Path),
                    ExportFBX = exportFBX,
                    ExportIFC = exportIFC,
                    ExportXray = exportXray,
                    CloudModel = cloudModel,
                    MirrorPlan = mirror,
                    ExecuteRoutines = executeRoutines,
                    ExportPDF = exportPDF,
                    NotifyEmailAddress = notifyEmailAddress,
                    NumFailed = numAttempted,
                    FailureMessages = new ObservableCollection<FailureMessageDto>(failureMessages),
                    CreatedBy = createdBy,
                    DateCreated = new FileInfo(Path).CreationTime.ToString("G")
                };

                // GarbeRenFile is read only after the DTO is built, and its absence still discards
                // the DTO by returning null.
                var xelmGarbeRenFile = root.Attribute("GarbeRenFile");
                if (xelmGarbeRenFile == null)
                {
                    return null;
                }
                // Built from the stored text without an existence check; GetOptSet receives its
                // full path.
                d.GarbeRenFile = new FileInfo(xelmGarbeRenFile.Value);
                // Revit notes list their project files under ProjectFiles, which
                // GetSelProjectFiles reads, so no SolveItems collection is assigned for them here.
                if (!isRevitJob)
                {
                    // Non-Revit notes always get a collection. It stays empty when GetDetails is
                    // false, and then no GetOptSet lookups are made.
                    d.SolveItems = new ObservableCollection<SolveItemDto>();
                    if (GetDetails)
                    {
                        var xelmSolveItems = root.Element("SolveItems");
                        // With details requested, an absent SolveItems element rejects the whole
                        // note, while an empty one is accepted.
                        if (xelmSolveItems == null)
                        {
                            return null;
                        }
                        // Children are read whatever their element name, and items without an
                        // OptionSet attribute are skipped.
                        foreach (var xelmSolveItem in xelmSolveItems.Elements())
                        {
                            var attOptionSet = xelmSolveItem.Attribute("OptionSet");
                            if (attOptionSet == null)
                            {
                                continue;
                            }

                            string code = attOptionSet.Value;
                            // For mirrored plans the lookup drops a leading "M-", so "M-A12" is
                            // looked up as "A12".
                            if (mirror && code.StartsWith("M-"))
                            {
                                code = code.Substring(2);
                            }
                            // GetOptSet is called with the GarbeRenFile path and a bare code; the
                            // returned object is used directly, so it must not be null.
                            OptSetDto optionSet = GetOptSet(d.GarbeRenFile.FullName, new OptSetDto { Code = code, Name = "" });
                            // The stored code, prefix included, replaces whatever code GetOptSet
                            // returned, so "M-A12" is what the solve item carries.
                            optionSet.Code = attOptionSet.Value;

                            // An item without ProjectFile is skipped, but only after GetOptSet has
                            // already been called for it.
                            var attFilePath = xelmSolveItem.Attribute("ProjectFile");
                            if (attFilePath == null)
                            {
                                continue;
                            }

                            // The project path is kept as text only; its existence is not checked.
                            FileModelDto fileModel = new FileModelDto { FilePath = attFilePath.Value };

                            // Each kept item pairs the resolved option set with its project file,
                            // in document order.
                            d.SolveItems.Add(new SolveItemDto(optionSet, fileModel));
                        }
                    }
                }

                d.CreatedBy = createdBy;
                d.DateCreated = new FileInfo(Path).CreationTime.ToString("G");

                return d;
            }
            else if (jobType == JobType.PublishAcad)
            {
                // PublishAcad notes carry no file locations or export flags; only identity,
                // notification and failure fields are returned.
                return new DispatchNoteDto
                {
                    JobId = jobId,
                    JobName = jobName,
                    JobType = jobType,
                    JobPriority = jobPriority,
                    Source = source,
                    DispatchNoteFile = new FileInfo(Path),
                    NotifyEmailAddress = notifyEmailAddress,
                    NumFailed = numAttempted,
                    FailureMessages = new ObservableCollection<FailureMessageDto>(failureMessages),
                    CreatedBy = createdBy,
                    DateCreated = new FileInfo(Path).CreationTime.ToString("G")
                };
            }
            else if (jobType == JobType.Multifamily)
            {
                // Multifamily branch: job-wide settings come from root attributes and per-unit
                // settings from Unit children, matching the layout CreateMultifamilyDispatchNote
                // writes.
                string assemblyTemplate = root.Attribute("AssemblyTemplate")?.Value ?? string.Empty;
                bool isAutoAssemble = false;
                bool.TryParse(root.Attribute("IsAutoAssemble")?.Value, out isAutoAssemble);

                string jobLocation = root.Attribute("JobLocation")?.Value ?? string.Empty;
                string outputLocation = root.Attribute("OutputLocation")?.Value ?? string.Empty;
                string outputName = root.Attribute("OutputName")?.Value ?? string.Empty;
                bool isOutPutLocationCustom = false;
                bool isOutPutNameCustom = false;
                bool.TryParse(root.Attribute("IsOutPutLocationCustom")?.Value, out isOutPutLocationCustom);
                bool.TryParse(root.Attribute("IsOutPutNameCustom")?.Value, out isOutPutNameCustom);

                string clientName = root.Attribute("ClientName")?.Value ?? string.Empty;
                string projectAddress = root.Attribute("ProjectAddress")?.Value ?? string.Empty;
                string subdivision = root.Attribute("Subdivision")?.Value ?? string.Empty;
                string lotNumber = root.Attribute("LotNumber")?.Value ?? string.Empty;

                bool isDWF = false;
                bool isDWFx = false;
                bool isPDF = false;
                bool.TryParse(root.Attribute("IsDWF")?.Value, out isDWF);
                bool.TryParse(root.Attribute("IsDWFx")?.Value, out isDWFx);
                bool.TryParse(root.Attribute("IsPDF")?.Value, out isPDF);

                bool isSolveOnLspRemote = false;
                bool isJobPriorityHigh = false;
                bool.TryParse(root.Attribute("IsSolveOnLspRemote")?.Value, out isSolveOnLspRemote);
                bool.TryParse(root.Attribute("IsJobPriorityHigh")?.Value, out isJobPriorityHigh);

                // An absent Units element and an empty one both give an empty unit list.
                var units = new List<MultifamilyUnitDto>();
                var xelmUnits = root.Element("Units");
                if (xelmUnits != null)
                {
                    // Only children named Unit are read, in document order; other children of
                    // Units are ignored.
                    foreach (var xelmUnit in xelmUnits.Elements("Unit"))
                    {
                        int unitNumber = 0;
                        // A missing or non-integer Number gives unit number 0.
                        int.TryParse(xelmUnit.Attribute("Number")?.Value, out unitNumber);

                        bool isMirror = false;
                        bool isUsePreviouslySolvedProject = false;
                        bool isSolveRoutines = false;
                        bool exportUnitFBX = false;
                        bool exportUnitIFC = false;
                        bool exportUnitXray = false;
                        bool isUnitDWF = false;
                        bool isUnitDWFx = false;
                        bool isUnitPDF = false;
                        bool isUploadToCloud = false;
                        bool isUnitOutPutLocationCustom = false;
                        bool isUnitOutPutNameCustom = false;
                        bool isUseGeneralSettingsForPublishSection = true;
                        bool isUseGeneralSettingsForJobSection = true;

                        bool.TryParse(xelmUnit.Attribute("IsMirror")?.Value, out isMirror);
                        bool.TryParse(xelmUnit.Attribute("IsUsePreviouslySolvedProject")?.Value, out isUsePreviouslySolvedProject);
                        bool.TryParse(xelmUnit.Attribute("IsSolveRoutines")?.Value, out isSolveRoutines);
                        bool.TryParse(xelmUnit.Attribute("ExportFBX")?.Value, out exportUnitFBX);
                        bool.TryParse(xelmUnit.Attribute("ExportIFC")?.Value, out exportUnitIFC);
                        bool.TryParse(xelmUnit.Attribute("ExportXray")?.Value, out exportUnitXray);
                        bool.TryParse(xelmUnit.Attribute("IsDWF")?.Value, out isUnitDWF);
                        bool.TryParse(xelmUnit.Attribute("IsDWFx")?.Value, out isUnitDWFx);
                        bool.TryParse(xelmUnit.Attribute("IsPDF")?.Value, out isUnitPDF);
                        bool.TryParse(xelmUnit.Attribute("IsUploadToCloud")?.Value, out isUploadToCloud);
                        bool.TryParse(xelmUnit.Attribute("IsOutPutLocationCustom")?.Value, out isUnitOutPutLocationCustom);
                        bool.TryParse(xelmUnit.Attribute("IsOutPutNameCustom")?.Value, out isUnitOutPutNameCustom);
                        bool.TryParse(xelmUnit.Attribute("IsUseGeneralSettingsForPublishSection")?.Value, out isUseGeneralSettingsForPublishSection);
                        bool.TryParse(xelmUnit.Attribute("IsUseGeneralSettingsForJobSection")?.Value, out isUseGeneralSettingsForJobSection);

                        var selectedOptGroups = new List<string>();
                        // Group entries without a Name attribute are skipped instead of being
                        // added as null.
                        var xelmOptGroups = xelmUnit.Element("SelectedOptGroups");
                        if (xelmOptGroups != null)
                        {
                            foreach (var xelmOptGroup in xelmOptGroups.Elements("OptGroup"))
                            {
                                string groupName = xelmOptGroup.Attribute("Name")?.Value;
                                if (groupName != null) selectedOptGroups.Add(groupName);
                            }
                        }

                        var selectedOptPackageGroups = new List<string>();
                        var xelmOptPackageGroups = xelmUnit.Element("SelectedOptPackageGroups");
                        if (xelmOptPackageGroups != null)
                        {
                            foreach (var xelmOptPackageGroup in xelmOptPackageGroups.Elements("OptPackageGroup"))
                            {
                                string groupName = xelmOptPackageGroup.Attribute("Name")?.Value;
                                if (groupName != null) selectedOptPackageGroups.Add(groupName);
                            }
                        }

                        var selectedOptSels = new List<MultifamilyOptSelDto>();
                        var xelmOptSels = xelmUnit.Element("SelectedOptSels");
                        if (xelmOptSels != null)
                        {
                            foreach (var xelmOptSel in xelmOptSels.Elements("OptSel"))
                            {
                                string code = xelmOptSel.Attribute("Code")?.Value;
                                // OptSel entries without a code are dropped, and a missing Name
                                // becomes an empty string.
                                if (string.IsNullOrEmpty(code)) continue;
                                selectedOptSels.Add(new MultifamilyOptSelDto
                                {
                                    Code = code,
                                    Name = xelmOptSel.Attribute("Name")?.Value ?? string.Empty
                                });
                            }
                        }

                        // XML names map back to DTO properties as BuildUnitElement wrote them, for
                        // example IsMirror to IsMirrorProject and FrontBackOffset to
                        // FrontBackUnitOffset.
                        units.Add(new MultifamilyUnitDto
                        {
                            UnitNumber = unitNumber,
                            UnitTitle = xelmUnit.Attribute("Title")?.Value ?? string.Empty,
                            SourceFile = xelmUnit.Attribute("SourceFile")?.Value ?? string.Empty,
                            ProjectFile = xelmUnit.Attribute("ProjectFile")?.Value ?? string.Empty,
                            IsMirrorProject = isMirror,
                            IsUsePreviouslySolvedProject = isUsePreviouslySolvedProject,
                            IsSolveRoutines = isSolveRoutines,
                            ExportFBX = exportUnitFBX,
                            ExportIFC = exportUnitIFC,
                            ExportXray = exportUnitXray,
                            IsDWF = isUnitDWF,
                            IsDWFx = isUnitDWFx,
                            IsPDF = isUnitPDF,
                            IsUploadToCloud = isUploadToCloud,
                            JobLocation = xelmUnit.Attribute("JobLocation")?.Value ?? string.Empty,
                            JobName = xelmUnit.Attribute("JobName")?.Value ?? string.Empty,
                            OutputLocation = xelmUnit.Attribute("OutputLocation")?.Value ?? string.Empty,
                            OutputName = xelmUnit.Attribute("OutputName")?.Value ?? string.Empty,
                            IsOutPutLocationCustom = isUnitOutPutLocationCustom,
                            IsOutPutNameCustom = isUnitOutPutNameCustom,
                            IsUseGeneralSettingsForPublishSection = isUseGeneralSettingsForPublishSection,
                            IsUseGeneralSettingsForJobSection = isUseGeneralSettingsForJobSection,
                            ClientName = xelmUnit.Attribute("ClientName")?.Value ?? string.Empty,
                            ProjectAddress = xelmUnit.Attribute("ProjectAddress")?.Value ?? string.Empty,
                            Subdivision = xelmUnit.Attribute("Subdivision")?.Value ?? string.Empty,
                            LotNumber = xelmUnit.Attribute("LotNumber")?.Value ?? string.Empty,
                            FrontBackUnitOffset = xelmUnit.Attribute("FrontBackOffset")?.Value ?? string.Empty,
                            VerticalUnitOffset = xelmUnit.Attribute("VerticalOffset")?.Value ?? string.Empty,
                            SelectedOptGroups = selectedOptGroups,
                            SelectedOptPackageGroups = selectedOptPackageGroups,
                            SelectedOptSels = selectedOptSels
                        });
                    }
                }

                // Unlike the lot branch, JobNumber, MirrorPlan and file locations are not read for
                // multifamily notes.
                return new DispatchNoteDto
                {
                    JobId = jobId,
                    JobName = jobName,
                    JobType = jobType,
                    JobPriority = jobPriority,
                    Source = source,
                    IsRevitJob = isRevitJob,
                    DispatchNoteFile = new FileInfo(Path),
                    NotifyEmailAddress = notifyEmailAddress,
                    NumFailed = numAttempted,
                    FailureMessages = new ObservableCollection<FailureMessageDto>(failureMessages),
                    CreatedBy = createdBy,
                    DateCreated = new FileInfo(Path).CreationTime.ToString("G"),
                    AssemblyTemplate = assemblyTemplate,
                    IsAutoAssemble = isAutoAssemble,
                    MultifamilyUnits = units,
                    CloudModel = cloudModel,
                    ExportFBX = exportFBX,
                    ExportIFC = exportIFC,
                    ExportXray = exportXray,
                    ExecuteRoutines = executeRoutines,
                    JobLocation = jobLocation,
                    OutputLocation = outputLocation,
                    OutputName = outputName,
                    IsOutPutLocationCustom = isOutPutLocationCustom,
                    IsOutPutNameCustom = isOutPutNameCustom,
                    ClientName = clientName,
                    ProjectAddress = projectAddress,
                    Subdivision = subdivision,
                    LotNumber = lotNumber,
                    IsDWF = isDWF,
                    IsDWFx = isDWFx,
                    IsPDF = isPDF,
                    IsSolveOnLspRemote = isSolveOnLspRemote,
                    IsJobPriorityHigh = isJobPriorityHigh
                };
            }

            // A JobType value that parsed but has no branch above ends here as null.
            return null;
        }

        /// <summary>
        /// Points a saved note at its job file. It creates FileLocations if needed, then adds a Job
        /// element or overwrites the text of the existing one. This fills the element that
        /// GetDispatchNote requires for GarbeRen lot notes.
        /// </summary>
        public void AddJobFileElement(string jobFileFullName)
        {
            XDocument doc = XDocument.Load(Path);
            XElement root = doc.Root;
            if (root != null)
            {
                XElement xelmFileLocations = root.Element("FileLocations");
                if (xelmFileLocations == null)
                {
                    xelmFileLocations = new XElement("FileLocations");
                    root.Add(xelmFileLocations);
                }

                XElement xelmPullFile = xelmFileLocations.Element("Job");
                if (xelmPullFile == null)
                {
                    xelmFileLocations.Add(new XElement("Job", jobFileFullName));
                }
                else
                {
                    // Only the first Job element is updated; any later ones are left as they are.
                    xelmPullFile.Value = jobFileFullName;
                }

                doc.Save(Path);
            }
        }

        public string getDatabaseIdentifier()
        {
            return Path;
        }

        /// <summary>
        /// Builds the Revit dispatch note in memory only; SaveDispatchNote writes it. GarbeRenFile
        /// must be set, and a null CreatedBy, with no fallback here, is rejected by LINQ to XML.
        /// </summary>
        public XDocument CreateDispatchNote(DispatchNoteDto dispatchNoteDto)
        {
            XElement xelmDispatchNodeRoot = new XElement("GarbeRenDispatchNote");

            // XAttribute stores the enum values by name, the form GetDispatchNote parses. IsRevit
            // is written here, so GetDispatchNote assigns no SolveItems for this note.
            xelmDispatchNodeRoot.Add(new XAttribute("IsRevit", dispatchNoteDto.IsRevitJob),
                new XAttribute("Source", dispatchNoteDto.Source),
                new XAttribute("JobId", dispatchNoteDto.JobId),
                new XAttribute("JobName", dispatchNoteDto.JobName),
                new XAttribute("JobType", dispatchNoteDto.JobType),
                new XAttribute("JobPriority", dispatchNoteDto.JobPriority),
                new XAttribute("ExportFBX", dispatchNoteDto.ExportFBX),
                new XAttribute("ExportIFC", dispatchNoteDto.ExportIFC),
                new XAttribute("ExportXray", dispatchNoteDto.ExportXray),
                new XAttribute("CloudModel", dispatchNoteDto.CloudModel),
                new XAttribute("MirrorPlan", dispatchNoteDto.MirrorPlan),
                new XAttribute("ExecuteRoutines", dispatchNoteDto.ExecuteRoutines),
                new XAttribute("ExportPDF", dispatchNoteDto.ExportPDF),
                new XAttribute("GarbeRenFile", dispatchNoteDto.GarbeRenFile.FullName),
                new XAttribute("CreatedBy", dispatchNoteDto.CreatedBy)               
                );

            // ProjectFiles is always present and is empty when the list is null;
            // GetSelProjectFiles reads it back. Every value listed must be non-null because
            // XAttribute rejects null, while the reader turns missing attributes into empty
            // strings or false.
            XElement xelmProjectFiles = new XElement("ProjectFiles");
            if (dispatchNoteDto.ProjectFiles != null)
            {
                foreach (RevitProjectFileDto rpfd in dispatchNoteDto.ProjectFiles)
                {
                    xelmProjectFiles.Add(new XElement("ProjectFile", 
                        new XAttribute("FileName", rpfd.FileName),
                        new XAttribute("SolvedFileName", rpfd.SolvedFileName),
                        new XAttribute("Rule", rpfd.Rule),
                        new XAttribute("DontMirror", rpfd.DontMirror),
                        new XAttribute("SolveOrder", rpfd.SolveOrder),
                        new XAttribute("ProjectId", rpfd.ProjectId),
                        new XAttribute("FolderId", rpfd.FolderId),
                        new XAttribute("IsCloudModel", rpfd.IsCloudModel),
                        new XAttribute("RevitProjectGuid", rpfd.RevitProjectGuid),
                        new XAttribute("RevitModelGuid", rpfd.RevitModelGuid)
                        ));
                }
            }
            xelmDispatchNodeRoot.Add(xelmProjectFiles);

            // Only the view name is stored; BuildExportViews attaches an option set code on read.
            XElement xelmExportViews = new XElement("ExportViews");
            if (dispatchNoteDto.ExportViews != null)
            {
                foreach (ExportViewDto dto in dispatchNoteDto.ExportViews)
                {
                    xelmExportViews.Add(new XElement("ExportView", 
                        new XAttribute("SourceViewName", dto.SourceViewName)
                        ));
                }
            }
            xelmDispatchNodeRoot.Add(xelmExportViews);

            return new XDocument(
                new XDeclaration("1.0", null, null),
                new object[] { xelmDispatchNodeRoot });
        }

        /// <summary>
        /// Writes the given document to Path, overwriting the file. Together with
        /// CreateDispatchNote this lets a caller build a note first and save it later.
        /// </summary>
        public void SaveDispatchNote(XDocument xdocDispatchNote)
        {
            xdocDispatchNote.Save(Path);
        }

        /// <summary>
        /// Reads the ProjectFiles list written by CreateDispatchNote into DTOs, in document order.
        /// </summary>
        public List<RevitProjectFileDto> GetSelProjectFiles()
        {
            XDocument doc = XDocument.Load(Path);
            XElement root = doc.Root;

            var projectFiles = new List<RevitProjectFileDto>();

            // A note without ProjectFiles, such as a lot or multifamily note, gives an empty list
            // rather than null.
            var xelmProjectFiles = root?.Element("ProjectFiles");
            if (xelmProjectFiles == null)
            {
                return projectFiles;
            }
            // Every child is read whatever its element name, and each absent string attribute
            // becomes an empty string.
            foreach (var xelmProjectFile in xelmProjectFiles.Elements())
            {
                // DontMirror is written by CreateDispatchNote; a missing or unparsable value
                // reads back as false.
                bool dontMirror = false;
                var attDontMirror = xelmProjectFile.Attribute("DontMirror");
                if (attDontMirror != null)
                {
                    if (bool.TryParse(attDontMirror.Value, out bool result))
                    {
                        dontMirror = result;
                    }
                }

                string projectId = xelmProjectFile.Attribute("ProjectId")?.Value ?? string.Empty;
                string folderId = xelmProjectFile.Attribute("FolderId")?.Value ?? string.Empty;
                bool isCloudModel = false;
                // IsCloudModel follows the same rule as DontMirror: it is false unless its text
                // parses as true.
                var attIsCloudModel = xelmProjectFile.Attribute("IsCloudModel");
                if (attIsCloudModel != null)
                {
                    if (bool.TryParse(attIsCloudModel.Value, out bool result))
                    {
                        isCloudModel = result;
                    }
                }

                string revitProjectGuid = xelmProjectFile.Attribute("RevitProjectGuid")?.Value ?? string.Empty;
                string revitModelGuid = xelmProjectFile.Attribute("RevitModelGuid")?.Value ?? string.Empty;
                // SolveOrder stays as text and no sorting is applied, so the list follows the
                // file's order.
                string solveOrder = xelmProjectFile.Attribute("SolveOrder")?.Value ?? string.Empty;

                string fileName = xelmProjectFile.Attribute("FileName")?.Value ?? string.Empty;
                string solvedFileName = xelmProjectFile.Attribute("SolvedFileName")?.Value ?? string.Empty;
                string rule = xelmProjectFile.Attribute("Rule")?.Value ?? string.Empty;
                RevitProjectFileDto projectFile = new RevitProjectFileDto
                {
                    SolveOrder = solveOrder,
                    FileName = fileName,
                    SolvedFileName = solvedFileName,
                    Rule = rule,
                    DontMirror = dontMirror,
                    ProjectId = projectId,
                    FolderId = folderId,
                    RevitProjectGuid = revitProjectGuid,
                    RevitModelGuid = revitModelGuid,
                    IsCloudModel = isCloudModel
                };
                projectFiles.Add(projectFile);
            }
            return projectFiles;
        }

        /// <summary>
        /// Turns each ExportViews child into a ViewModelDto and stamps every one with the same
        /// optSetCode, so one call yields the view list for one option set.
        /// </summary>
        public List<ViewModelDto> BuildExportViews(string optSetCode)
        {
            // The file is reloaded on every call, so repeated calls see the latest saved note.
            XDocument doc = XDocument.Load(Path);
            XElement root = doc.Root;

            var exportViews = new List<ViewModelDto>();

            var xelmExportViews = root?.Element("ExportViews");
            if (xelmExportViews != null)
            {
                foreach (var xelmExportView in xelmExportViews.Elements())
                {

                    // A view without SourceViewName is kept with an empty name instead of being
                    // skipped.
                    string sourceViewName = xelmExportView.Attribute("SourceViewName")?.Value ?? string.Empty;
                    ViewModelDto exportView = new ViewModelDto
                    {
                        SourceViewName = sourceViewName,
                        OptSetCode = optSetCode
                    };
                    exportViews.Add(exportView);
                }
            }

            return exportViews;
        }
    }
}
