/*
 * Carries a total count and an optional list of failed QcOptionSetItem entries, reporting failure
 * from that list alone, never from TotalCount.
 */
using System.Collections.Generic;
using System.Windows;
using GarbeRen.Common;
using GarbeRen.Common.Models;

namespace GarbeRen.Revit.QcOptionSets.Services;

public class QcPersistResult
{
	private List<QcOptionSetItem>? _FailedItems;
	private int _TotalCount;

	public List<QcOptionSetItem>? FailedItems {
		get { return _FailedItems; }
		set { _FailedItems = value; }
	}
	public int TotalCount {
		get { return _TotalCount; }
		set { _TotalCount = value; }
	}
	/// <summary>
	/// False both when FailedItems is null and when it is empty, so callers need no separate null
	/// check.
	/// </summary>
	public bool HasFailures
		=> FailedItems != null && FailedItems.Count > 0;
}
