using System;
using System.Runtime.Serialization;

namespace WebApiViewModels.FenteVikPayrollViewModels
{
	/// <summary>
	/// WeEmployeeBankView
	/// </summary>
	[DataContract(Name = "WeEmployeeBankView", Namespace = "https://api.payroll.example/Entities/v2")]
	
    public class WeEmployeeBankView
    {
        /// <summary>
		/// Identifier
		/// </summary>
		/// <value>Value for Id property</value>
        [DataMember(Name="Id", EmitDefaultValue=false)]
        public virtual long Id { get; set; }
        /// <summary>
		/// Employee No
		/// </summary>
		/// <value>Value for EmployeeNo</value>
        [DataMember(Name="EmployeeNo", EmitDefaultValue=false)]
        public virtual string EmployeeNo { get; set; }
        /// <summary>
		/// Sequence
		/// </summary>
		/// <value>Value for Sequence</value>
        [DataMember(Name="Sequence", EmitDefaultValue=false)]
        public virtual int? Sequence { get; set; }
        /// <summary>
		/// Pay Method
		/// </summary>
		/// <value>Value for PayMethod</value>
        [DataMember(Name="PayMethod", EmitDefaultValue=false)]
        public virtual string PayMethod { get; set; }
        /// <summary>
		/// Bank
		/// </summary>
		/// <value>Value for Bank</value>
        [DataMember(Name="Bank", EmitDefaultValue=false)]
        public virtual string Bank { get; set; }
        /// <summary>
		/// BSB
		/// </summary>
		/// <value>Value for BSB</value>
        [DataMember(Name="BSB", EmitDefaultValue=false)]
        public virtual string BSB { get; set; }
        /// <summary>
		/// Account Number
		/// </summary>
		/// <value>Value for AccountNo</value>
        [DataMember(Name="AccountNo", EmitDefaultValue=false)]
        public virtual string AccountNo { get; set; }
        /// <summary>
		/// Account Suffix
		/// </summary>
		/// <value>Value for AccountSuffix</value>
        [DataMember(Name="AccountSuffix", EmitDefaultValue=false)]
        public virtual string AccountSuffix { get; set; }
        /// <summary>
		/// Account Name
		/// </summary>
		/// <value>Value for AccountName</value>
        [DataMember(Name="AccountName", EmitDefaultValue=false)]
        public virtual string AccountName { get; set; }
        /// <summary>
		/// Amount
		/// </summary>
		/// <value>Value for Amount</value>
        [DataMember(Name="Amount", EmitDefaultValue=false)]
        public virtual float? Amount { get; set; }
        /// <summary>
		/// Default
		/// </summary>
		/// <value>Value for Default</value>
        [DataMember(Name="Default", EmitDefaultValue=false)]
        public virtual Boolean Default { get; set; }

		
        /// <summary>
		/// Default constructor
		/// </summary>
		public WeEmployeeBankView ()
		{
		
		}

    }
}
