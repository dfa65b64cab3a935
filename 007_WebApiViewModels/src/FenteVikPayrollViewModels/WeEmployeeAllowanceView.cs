using System.Runtime.Serialization;

namespace WebApiViewModels.FenteVikPayrollViewModels
{
	/// <summary>
	/// Employee Allowance's view
	/// </summary>
	[DataContract(Name = "WeEmployeeAllowanceView", Namespace = "https://api.payroll.example/Entities/v2")]
	
    public class WeEmployeeAllowanceView 
    {
        /// <summary>
		/// Identifier
		/// </summary>
		/// <value>Value for Id property</value>
        [DataMember(Name="Id", EmitDefaultValue=false)]
        public virtual long Id { get; set; }
        /// <summary>
		/// Employee
		/// </summary>
		/// <value>Value for EmployeeNo</value>
        [DataMember(Name="EmployeeNo", EmitDefaultValue=false)]
        public virtual string EmployeeNo { get; set; }
        /// <summary>
		/// EmpGpCert
		/// </summary>
		/// <value>Value for EmpGpCert</value>
        [DataMember(Name="EmpGpCert", EmitDefaultValue=false)]
        public virtual string EmpGpCert { get; set; }
        /// <summary>
		/// Key
		/// </summary>
		/// <value>Value for AllowanceKey</value>
        [DataMember(Name="AllowanceKey", EmitDefaultValue=false)]
        public virtual string AllowanceKey { get; set; }
        /// <summary>
		/// Accrual Key
		/// </summary>
		/// <value>Value for AllowanceAccrual</value>
        [DataMember(Name="AllowanceAccrual", EmitDefaultValue=false)]
        public virtual string AllowanceAccrual { get; set; }
        /// <summary>
		/// Department
		/// </summary>
		/// <value>Value for Department</value>
        [DataMember(Name="Department", EmitDefaultValue=false)]
        public virtual string Department { get; set; }
        /// <summary>
		/// Active
		/// </summary>
		/// <value>Value for Active</value>
        [DataMember(Name="Active", EmitDefaultValue=false)]
        public virtual long? Active { get; set; }
        /// <summary>
		/// On Group Certificate
		/// </summary>
		/// <value>Value for OnGroupCert</value>
        [DataMember(Name="OnGroupCert", EmitDefaultValue=false)]
        public virtual bool? OnGroupCert { get; set; }
        /// <summary>
		/// Show On Group Cert as
		/// </summary>
		/// <value>Value for ShowOnGpCertAs</value>
        [DataMember(Name="ShowOnGpCertAs", EmitDefaultValue=false)]
        public virtual string ShowOnGpCertAs { get; set; }
        /// <summary>
		/// Pay always
		/// </summary>
		/// <value>Value for PayAlways</value>
        [DataMember(Name="PayAlways", EmitDefaultValue=false)]
        public virtual long? PayAlways { get; set; }
        /// <summary>
		/// Accrued amount
		/// </summary>
		/// <value>Value for AccruedAmount</value>
        [DataMember(Name="AccruedAmount", EmitDefaultValue=false)]
        public virtual float? AccruedAmount { get; set; }
        /// <summary>
		/// Use Factor
		/// </summary>
		/// <value>Value for AverageCalcOn</value>
        [DataMember(Name="AverageCalcOn", EmitDefaultValue=false)]
        public virtual bool? AverageCalcOn { get; set; }
        /// <summary>
		/// Amount
		/// </summary>
		/// <value>Value for Amount</value>
        [DataMember(Name="Amount", EmitDefaultValue=false)]
        public virtual float? Amount { get; set; }
        /// <summary>
		/// Override Amount
		/// </summary>
		/// <value>Value for OverrideDefault</value>
        [DataMember(Name="OverrideDefault", EmitDefaultValue=false)]
        public virtual bool? OverrideDefault { get; set; }
        /// <summary>
		/// Exclude income
		/// </summary>
		/// <value>Value for ExcludeIncome</value>
        [DataMember(Name="ExcludeIncome", EmitDefaultValue=false)]
        public virtual bool? ExcludeIncome { get; set; }

		
        /// <summary>
		/// Default constructor
		/// </summary>
		public WeEmployeeAllowanceView ()
		{
		
		}

    }
}
