/*
 * Holds the wall and opening family types that AutoDimSymbolLookup picks; either stays null if
 * none matched, and the debugger shows only the properties.
 */
using System.Diagnostics;
using Autodesk.Revit.DB;

namespace GarbeRen.Revit
{
	public class AutoDimSymbols
	{
	    [DebuggerBrowsable(DebuggerBrowsableState.Never)]
		private FamilySymbol _Wall;
		
		[DebuggerBrowsable(DebuggerBrowsableState.Never)]
		private FamilySymbol _Opening;
		
		public FamilySymbol Wall
		{
			get
			{
				return this._Wall;
			}
			set
			{
				this._Wall = value;
			}
		}
		
		public FamilySymbol Opening
		{
			get
			{
				return this._Opening;
			}
			set
			{
				this._Opening = value;
			}
		}

	}
}
