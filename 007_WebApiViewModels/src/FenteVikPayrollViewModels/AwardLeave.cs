using System;

namespace WebApiViewModels.FenteVikPayrollViewModels
{
	/// <summary>
	/// Award Leave
	/// </summary>
    public class AwardLeave
    {
        /// <summary>
		/// Identifier
		/// </summary>
        public long Id { get; set; }
        /// <summary>
		/// Leave Type Id
		/// </summary>
        public long? LeaveTypeId { get; set; }
        /// <summary>
		/// Parent Id
		/// </summary>
        public long? ParentId { get; set; }

        /// <summary>
		/// Default constructor
		/// </summary>
		public AwardLeave ()
		{
		
		}

    }
}
