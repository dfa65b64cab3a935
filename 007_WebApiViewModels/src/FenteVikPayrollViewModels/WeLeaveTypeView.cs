using System;

namespace WebApiViewModels.FenteVikPayrollViewModels
{
	/// <summary>
	/// Leave Type View
	/// </summary>
    public class WeLeaveTypeView
    {
        /// <summary>
		/// Identifier
		/// </summary>
        public long Id { get; set; }
        /// <summary>
		/// Type
		/// </summary>
        public string Type { get; set; }
        /// <summary>
		/// Sort Key
		/// </summary>
        public long SortKey { get; set; }
        /// <summary>
		/// Description
		/// </summary>
        public string Description { get; set; }
        /// <summary>
		/// Short Description
		/// </summary>
        public string ShortDesc { get; set; }
        /// <summary>
		/// Accruals Show On Payslip
		/// </summary>
        public bool AccrualsShowOnPayslip { get; set; }
        /// <summary>
		/// Entitlements Show On Payslip
		/// </summary>
        public bool EntitlementsShowOnPayslip { get; set; }
        /// <summary>
		/// GL Account No
		/// </summary>
        public string GLAccountNo { get; set; }
        /// <summary>
		/// GL On Cost Percentage
		/// </summary>
        public long GLOnCostPercentage { get; set; }
        /// <summary>
		/// Calculation Method
		/// </summary>
        public long CalculationMethod { get; set; }

        /// <summary>
		/// Default constructor
		/// </summary>
		public WeLeaveTypeView ()
		{
		
		}

    }
}
