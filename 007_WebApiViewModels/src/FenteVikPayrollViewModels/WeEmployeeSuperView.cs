using System;
using System.Runtime.Serialization;

namespace WebApiViewModels.FenteVikPayrollViewModels
{
	/// <summary>
	/// Employee Super view
	/// </summary>
	[DataContract(Name = "WeEmployeeSuperView", Namespace = "https://api.payroll.example/Entities/v2")]
	
    public class WeEmployeeSuperView 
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
		/// Fund
		/// </summary>
		/// <value>Value for SuperFund</value>
        [DataMember(Name="SuperFund", EmitDefaultValue=false)]
        public virtual string SuperFund { get; set; }
        /// <summary>
		/// Membership No.
		/// </summary>
		/// <value>Value for MembershipNo</value>
        [DataMember(Name="MembershipNo", EmitDefaultValue=false)]
        public virtual string MembershipNo { get; set; }
        /// <summary>
		/// Amount
		/// </summary>
		/// <value>Value for Contribution</value>
        [DataMember(Name="Contribution", EmitDefaultValue=false)]
        public virtual float? Contribution { get; set; }
        /// <summary>
		/// Percentage
		/// </summary>
		/// <value>Value for PercentFlag</value>
        [DataMember(Name="PercentFlag", EmitDefaultValue=false)]
        public virtual bool PercentFlag { get; set; }
        /// <summary>
		/// Contribution Type
		/// </summary>
		/// <value>Value for ContributionType</value>
        [DataMember(Name="ContributionType", EmitDefaultValue=false)]
        public virtual string ContributionType { get; set; }
        /// <summary>
		/// Include as RESC
		/// </summary>
		/// <value>Value for IncludeAsRESC</value>
        [DataMember(Name="IncludeAsRESC", EmitDefaultValue=false)]
        public virtual bool IncludeAsRESC { get; set; }
        /// <summary>
		/// Join Date
		/// </summary>
		/// <value>Value for JoinDate</value>
        [DataMember(Name="JoinDate", EmitDefaultValue=false)]
        public virtual DateTime? JoinDate { get; set; }
        /// <summary>
		/// Out Date
		/// </summary>
		/// <value>Value for OutDate</value>
        [DataMember(Name="OutDate", EmitDefaultValue=false)]
        public virtual DateTime? OutDate { get; set; }
        /// <summary>
		/// Contribution Type (Additional)
		/// </summary>
		/// <value>Value for ContributionTypeAdditional</value>
        [DataMember(Name="ContributionTypeAdditional", EmitDefaultValue=false)]
        public virtual string ContributionTypeAdditional { get; set; }

		
        /// <summary>
		/// Default constructor
		/// </summary>
		public WeEmployeeSuperView ()
		{
		
		}

    }
}
