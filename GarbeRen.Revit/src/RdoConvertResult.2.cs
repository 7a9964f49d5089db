/*
 * Holds the outcome of one run as plain settable properties: names, a fatal message, scope-box
 * sizing, element and view counts, delete results, error and warning lists, copied element ids and
 * elapsed time. The constructor fills every member with a non-null starting value. Success and
 * partial-issue status are computed from these values rather than stored, so they always follow
 * the current counts and message.
 */
using Autodesk.Revit.DB;
using System;
using System.Collections.Generic;

namespace GarbeRen.Revit
{
    public class RdoConvertResult
    {
        /// <summary>
        /// These texts suit FatalError; IsSuccess only checks that FatalError is non-empty, so any
        /// of them would mark the result as failed.
        /// </summary>
        public const string FatalNoScopeBox = "No scope box";
        public const string FatalNoElements = "No model elements";
        public const string FatalNoBoundingBox = "Could not compute bounding box";
        public const string FatalPlanesNoIntersect = "do not intersect";
        public const string FatalSaveDataFailed = "could not save GarbeRen option data";

        /// <summary>
        /// Every string starts empty and every list starts as a new empty list, so callers can test
        /// IsNullOrEmpty and call Add without null checks; each result gets its own lists.
        /// </summary>
        public RdoConvertResult()
        {
            OptionName = string.Empty;
            RevitOptionName = string.Empty;
            SetName = string.Empty;
            FatalError = string.Empty;
            ScopeBox = null;
            ScopeBoxCreated = false;
            ScopeBoxUndersized = false;
            ScopeBoxTemplateWidth = 0.0;
            ScopeBoxTemplateDepth = 0.0;
            ScopeBoxRequiredWidth = 0.0;
            ScopeBoxRequiredDepth = 0.0;
            ScopeBoxFailureMsg = string.Empty;
            ModelElementCount = 0;
            DetailElementCount = 0;
            ModelElementsAttempted = 0;
            ModelElementsCopied = 0;
            ModelElementsFailed = 0;
            ModelGroupCreated = false;
            ModelElementFailures = new List<RdoElementFailure>();
            ViewsAttempted = 0;
            ViewsGrouped = 0;
            ViewsSkipped = 0;
            ViewGroupDetails = new List<RdoViewGroupDetail>();
            DeleteAttempted = false;
            DeleteSucceeded = false;
            DeletedElementCount = 0;
            DeleteFailureMsg = string.Empty;
            DeleteOptionAttempted = false;
            DeleteOptionSucceeded = false;
            DeleteOptionFailureMsg = string.Empty;
            CleanupErrors = new List<string>();
            Warnings = new List<string>();
            AlreadyConverted = false;
            CopiedMMIds = new List<ElementId>();
            CopiedMMGroupId = ElementId.InvalidElementId;
            ElapsedTime = TimeSpan.Zero;
        }

        public string OptionName { get; set; }
        public string RevitOptionName { get; set; }
        public string SetName { get; set; }

        public string FatalError { get; set; }
        /// <summary>
        /// Depends only on FatalError; failure counts don't change it. For example, an empty
        /// FatalError with ModelElementsFailed at 3 gives IsSuccess true and HasPartialIssues true.
        /// </summary>
        public bool IsSuccess => string.IsNullOrEmpty(FatalError);
        /// <summary>
        /// Is false whenever a fatal error is set, so a result is fatal, partial or clean, never
        /// both fatal and partial.
        /// </summary>
        public bool HasPartialIssues => IsSuccess &&
            (ModelElementsFailed > 0 || ScopeBoxUndersized || ViewsSkipped > 0);

        public Element ScopeBox { get; set; }
        public bool ScopeBoxCreated { get; set; }
        /// <summary>
        /// A true value alone makes a successful result partial.
        /// </summary>
        public bool ScopeBoxUndersized { get; set; }
        public double ScopeBoxTemplateWidth { get; set; }
        public double ScopeBoxTemplateDepth { get; set; }
        public double ScopeBoxRequiredWidth { get; set; }
        public double ScopeBoxRequiredDepth { get; set; }
        public string ScopeBoxFailureMsg { get; set; }

        public int ModelElementCount { get; set; }
        public int DetailElementCount { get; set; }

        public int ModelElementsAttempted { get; set; }
        public int ModelElementsCopied { get; set; }
        /// <summary>
        /// Each counter is set on its own; nothing here keeps Copied plus Failed equal to
        /// Attempted.
        /// </summary>
        public int ModelElementsFailed { get; set; }
        public bool ModelGroupCreated { get; set; }
        public List<RdoElementFailure> ModelElementFailures { get; set; }

        public int ViewsAttempted { get; set; }
        public int ViewsGrouped { get; set; }
        /// <summary>
        /// Any skipped view alone makes a successful result partial.
        /// </summary>
        public int ViewsSkipped { get; set; }
        public List<RdoViewGroupDetail> ViewGroupDetails { get; set; }

        public bool DeleteAttempted { get; set; }
        public bool DeleteSucceeded { get; set; }
        public int DeletedElementCount { get; set; }
        public string DeleteFailureMsg { get; set; }

        public bool DeleteOptionAttempted { get; set; }
        public bool DeleteOptionSucceeded { get; set; }
        public string DeleteOptionFailureMsg { get; set; }

        public List<string> CleanupErrors { get; set; }
        public List<string> Warnings { get; set; }
        public bool AlreadyConverted { get; set; }
        public List<ElementId> CopiedMMIds { get; set; }
        /// <summary>
        /// Starts as InvalidElementId, not null, so compare against InvalidElementId to tell
        /// whether a group id was recorded.
        /// </summary>
        public ElementId CopiedMMGroupId { get; set; }

        /// <summary>
        /// Stays zero unless a caller sets it.
        /// </summary>
        public TimeSpan ElapsedTime { get; set; }
    }
}
