/*
 * Mutable record of one conversion run's outcome: names, scope box results, copy and grouping
 * counts, deletion outcomes, cleanup errors, warnings and elapsed time. Success and partial-issue
 * status are derived from these values rather than stored.
 */
using System;
using System.Collections.Generic;
using Autodesk.Revit.DB;

namespace GarbeRen.Revit
{
	public class RdoConvertResult
	{
		/// <summary>
		/// IsSuccess only tests whether FatalError is empty, so assigning any of these texts, or
		/// any other non-empty string, marks the run as failed.
		/// </summary>
		public const string FatalNoScopeBox = "No scope box";
		public const string FatalNoElements = "No model elements";
		public const string FatalNoBoundingBox = "Could not compute bounding box";
		public const string FatalPlanesNoIntersect = "do not intersect";
		public const string FatalSaveDataFailed = "could not save GarbeRen option data";

		/// <summary>
		/// Strings start empty and lists start as new instances, so a fresh result reports success
		/// and callers can append failures, details or warnings without null checks.
		/// </summary>
		public RdoConvertResult()
		{
			OptionName		= string.Empty;
			RevitOptionName	= string.Empty;
			SetName			= string.Empty;
			FatalError		= string.Empty;
			// Stays null until a scope box is assigned.
			ScopeBox		= null;

			ScopeBoxCreated		= false;
			ScopeBoxUndersized	= false;
			ScopeBoxTemplateWidth	= 0;
			ScopeBoxTemplateDepth	= 0;
			ScopeBoxRequiredWidth	= 0;
			ScopeBoxRequiredDepth	= 0;
			ScopeBoxFailureMsg		= string.Empty;

			ModelElementCount	= 0;
			DetailElementCount	= 0;

			ModelElementsAttempted	= 0;
			ModelElementsCopied		= 0;
			ModelElementsFailed		= 0;
			ModelGroupCreated		= false;
			ModelElementFailures	= new List<RdoElementFailure>();

			ViewsAttempted	= 0;
			ViewsGrouped	= 0;
			ViewsSkipped	= 0;
			ViewGroupDetails = new List<RdoViewGroupDetail>();

			DeleteAttempted		= false;
			DeleteSucceeded		= false;
			DeletedElementCount	= 0;
			DeleteFailureMsg	= string.Empty;

			DeleteOptionAttempted	= false;
			DeleteOptionSucceeded	= false;
			DeleteOptionFailureMsg	= string.Empty;

			CleanupErrors	= new List<string>();
			Warnings		= new List<string>();

			AlreadyConverted	= false;
			CopiedMMIds			= new List<ElementId>();
			// InvalidElementId marks that no group id has been recorded yet.
			CopiedMMGroupId		= ElementId.InvalidElementId;
			ElapsedTime			= TimeSpan.Zero;
		}

		public string							OptionName				{ get; set; }
		public string							RevitOptionName			{ get; set; }
		public string							SetName					{ get; set; }
		/// <summary>
		/// Both null and empty count as no fatal error.
		/// </summary>
		public string							FatalError				{ get; set; }
		public Autodesk.Revit.DB.Element		ScopeBox				{ get; set; }

		public bool		ScopeBoxCreated			{ get; set; }
		/// <summary>
		/// Read by HasPartialIssues; an undersized scope box alone still counts as a partial issue.
		/// </summary>
		public bool		ScopeBoxUndersized		{ get; set; }
		public double	ScopeBoxTemplateWidth	{ get; set; }
		public double	ScopeBoxTemplateDepth	{ get; set; }
		public double	ScopeBoxRequiredWidth	{ get; set; }
		public double	ScopeBoxRequiredDepth	{ get; set; }
		public string	ScopeBoxFailureMsg		{ get; set; }

		public int	ModelElementCount	{ get; set; }
		public int	DetailElementCount	{ get; set; }

		public int		ModelElementsAttempted	{ get; set; }
		public int		ModelElementsCopied		{ get; set; }
		public int		ModelElementsFailed		{ get; set; }
		public bool		ModelGroupCreated		{ get; set; }
		public List<RdoElementFailure> ModelElementFailures { get; set; }

		public int	ViewsAttempted	{ get; set; }
		public int	ViewsGrouped	{ get; set; }
		public int	ViewsSkipped	{ get; set; }
		public List<RdoViewGroupDetail> ViewGroupDetails { get; set; }

		public bool		DeleteAttempted		{ get; set; }
		public bool		DeleteSucceeded		{ get; set; }
		public int		DeletedElementCount	{ get; set; }
		public string	DeleteFailureMsg		{ get; set; }

		public bool		DeleteOptionAttempted	{ get; set; }
		public bool		DeleteOptionSucceeded	{ get; set; }
		public string	DeleteOptionFailureMsg	{ get; set; }

		public List<string>	CleanupErrors	{ get; set; }
		public List<string>	Warnings		{ get; set; }

		public bool		AlreadyConverted	{ get; set; }
		public List<ElementId>	CopiedMMIds		{ get; set; }
		public ElementId		CopiedMMGroupId	{ get; set; }
		public TimeSpan			ElapsedTime		{ get; set; }

		public bool IsSuccess
		{
			get { return string.IsNullOrEmpty( FatalError ); }
		}

		/// <summary>
		/// True only for a run without a fatal error that still had element failures, skipped views
		/// or an undersized scope box. For example, an empty FatalError with ViewsSkipped = 2 gives
		/// true, while any non-empty FatalError gives false whatever the counts.
		/// </summary>
		public bool HasPartialIssues
		{
			get
			{
				return IsSuccess &&
					( ModelElementsFailed > 0 || ViewsSkipped > 0 || ScopeBoxUndersized );
			}
		}
	}
}
