/*
 * Groups the job priority, source and type enums under one static class; each member starts at 1,
 * so a default of 0 is unnamed.
 */
namespace GarbeRen.DataIsolation;
public static class Enums
{
	/// <summary>
	/// Sorting by the underlying value gives High, Low, Normal.
	/// </summary>
	public enum JobPriority
	{
		High = 1,
		Low = 2,
		Normal = 3,
	}

	public enum JobSource
	{
		GarbeRen = 1,
		Pipeline = 2
	}

	public enum JobType
	{
		Lot = 1,
		PublishAcad = 2,
		MasterSet = 3,
		QcMasterSet = 4,
		Multifamily = 5
	}
}
