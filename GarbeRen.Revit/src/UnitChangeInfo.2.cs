/*
 * Holds one unit's integer index and a set of independent boolean flags, named for kinds of change
 * plus resolve and reposition needs; each flag is a plain stored property with no validation or
 * link to the other flags.
 */
namespace GarbeRen.Revit;

public class UnitChangeInfo
{
	//Public Backing Fields//
	private int _UnitIndex;
	private bool _NeedsResolve;
	private bool _NeedsRepositioning;
	private bool _ProjectFileChanged;
	private bool _OffsetChanged;
	private bool _OptionSelectionsChanged;
	private bool _MirrorProjectChanged;
	private bool _UsePreviouslySolvedProjectChanged;
	private bool _PublishSettingsChanged;
	private bool _JobDetailsChanged;
	//Constructors//
	public UnitChangeInfo()
	{
		// These assignments go through the properties and match the bool defaults, so a new
		// instance reports no change; UnitIndex is not assigned and starts at 0, the same as a
		// real index 0.
		NeedsResolve = false;
		NeedsRepositioning = false;
		ProjectFileChanged = false;
		OffsetChanged = false;
		OptionSelectionsChanged = false;
		MirrorProjectChanged = false;
		UsePreviouslySolvedProjectChanged = false;
		PublishSettingsChanged = false;
		JobDetailsChanged = false;
	}

	//Public Backing Field Properties//

	public int UnitIndex
	{
		// The index is stored as given, so negative or out-of-range values are accepted unchecked.
		get => _UnitIndex;
		set => _UnitIndex = value;
	}
	public bool NeedsResolve
	{
		get => _NeedsResolve;
		set => _NeedsResolve = value;
	}
	public bool NeedsRepositioning
	{
		get => _NeedsRepositioning;
		set => _NeedsRepositioning = value;
	}
	public bool ProjectFileChanged
	{
		get => _ProjectFileChanged;
		set => _ProjectFileChanged = value;
	}
	public bool OffsetChanged
	{
		get => _OffsetChanged;
		set => _OffsetChanged = value;
	}
	public bool OptionSelectionsChanged
	{
		get => _OptionSelectionsChanged;
		set => _OptionSelectionsChanged = value;
	}
	public bool MirrorProjectChanged
	{
		get => _MirrorProjectChanged;
		set => _MirrorProjectChanged = value;
	}
	public bool UsePreviouslySolvedProjectChanged
	{
		get => _UsePreviouslySolvedProjectChanged;
		set => _UsePreviouslySolvedProjectChanged = value;
	}
	public bool PublishSettingsChanged
	{
		get => _PublishSettingsChanged;
		set
		{
			// Despite the block body, this setter only stores the value, just like the other
			// setters.
			_PublishSettingsChanged = value;
		}
	}
	public bool JobDetailsChanged
	{
		get=>_JobDetailsChanged;
		set=>_JobDetailsChanged = value;
	}
}
