/*
 * Holds one IValueCursor; Release resets it, then clears the field.
 */
using System.Data.Common;
using System.Security;

namespace Licensing
{
	internal class ReleasableHolder : vj
	{
		public void Release()
		{
			// Resource must be non-null here, so call Release once per assignment.
			Resource.Reset();
			Resource = null;
		}

		public IValueCursor Resource = null;

		public ReleasableHolder()
		{
		}
	}
}
