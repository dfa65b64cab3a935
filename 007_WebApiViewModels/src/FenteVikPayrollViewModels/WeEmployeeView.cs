using System;
using System.Runtime.Serialization;

namespace WebApiViewModels.FenteVikPayrollViewModels
{
	/// <summary>
	/// WeEmployeeView
	/// </summary>
	[DataContract(Name = "WeEmployeeView", Namespace = "https://api.payroll.example/Entities/v2")]
	
    public class WeEmployeeView 
    {
		/// <summary>
		/// Identifier
		/// </summary>
		/// <value>Value for Id property</value>
        [DataMember(Name="Id", EmitDefaultValue=false)]
        public virtual long Id { get; set; }

		/// <summary>
		/// APIChangeEmployeeId
		/// </summary>
		/// <value>Value for APIChangeEmployeeId</value>
		[DataMember(Name = "APIChangeEmployeeId", EmitDefaultValue = false)]
		public virtual long? APIChangeEmployeeId { get; set; }

		/// <summary>
		/// APIChangeType
		/// </summary>
		/// <value>Value for APIChangeType</value>
		[DataMember(Name = "APIChangeType", EmitDefaultValue = false)]
		public virtual string APIChangeType { get; set; }

		/// <summary>
		/// APIChangedByWE
		/// </summary>
		/// <value>Value for APIChangedByWE</value>
		[DataMember(Name = "APIChangedByWE", EmitDefaultValue = false)]
		public virtual bool? APIChangedByWE { get; set; }

		/// <summary>
		/// APIRejectedTimeStamp
		/// </summary>
		/// <value>Value for APIRejectedTimeStamp</value>
		[DataMember(Name = "APIRejectedTimeStamp", EmitDefaultValue = false)]
		public virtual DateTime? APIRejectedTimeStamp { get; set; }

		/// <summary>
		/// APIImplementedTimeStamp
		/// </summary>
		/// <value>Value for APIImplementedTimeStamp</value>
		[DataMember(Name = "APIImplementedTimeStamp", EmitDefaultValue = false)]
		public virtual DateTime? APIImplementedTimeStamp { get; set; }

		/// <summary>
		/// APIPickedUpTimestamp
		/// </summary>
		/// <value>Value for APIPickedUpTimestamp</value>
		[DataMember(Name = "APIPickedUpTimestamp", EmitDefaultValue = false)]
		public virtual DateTime? APIPickedUpTimestamp { get; set; }


		/// <summary>
		/// APIRejectedReasonMessage
		/// </summary>
		/// <value>Value for APIRejectedReasonMessage</value>
		[DataMember(Name = "APIRejectedReasonMessage", EmitDefaultValue = false)]
		public virtual string APIRejectedReasonMessage { get; set; }

		/// <summary>
		/// Employee No
		/// </summary>
		/// <value>Value for EmployeeNo</value>
		[DataMember(Name="EmployeeNo", EmitDefaultValue=false)]
        public virtual string EmployeeNo { get; set; }
        /// <summary>
		/// Lastname
		/// </summary>
		/// <value>Value for LastName</value>
        [DataMember(Name="LastName", EmitDefaultValue=false)]
        public virtual string LastName { get; set; }
        /// <summary>
		/// Firstname
		/// </summary>
		/// <value>Value for FirstName</value>
        [DataMember(Name="FirstName", EmitDefaultValue=false)]
        public virtual string FirstName { get; set; }
        /// <summary>
		/// Third name
		/// </summary>
		/// <value>Value for SecondName</value>
        [DataMember(Name="SecondName", EmitDefaultValue=false)]
        public virtual string SecondName { get; set; }
        /// <summary>
		/// Title
		/// </summary>
		/// <value>Value for Title</value>
        [DataMember(Name="Title", EmitDefaultValue=false)]
        public virtual string Title { get; set; }
        /// <summary>
		/// Job Title
		/// </summary>
		/// <value>Value for JobTitle</value>
        [DataMember(Name="JobTitle", EmitDefaultValue=false)]
        public virtual string JobTitle { get; set; }
        /// <summary>
		/// Home Address (Street)
		/// </summary>
		/// <value>Value for HomeAddress</value>
        [DataMember(Name="HomeAddress", EmitDefaultValue=false)]
        public virtual string HomeAddress { get; set; }
        /// <summary>
		/// Home Address (City)
		/// </summary>
		/// <value>Value for HomeCity</value>
        [DataMember(Name="HomeCity", EmitDefaultValue=false)]
        public virtual string HomeCity { get; set; }
        /// <summary>
		/// Home Address (State)
		/// </summary>
		/// <value>Value for HomeState</value>
        [DataMember(Name="HomeState", EmitDefaultValue=false)]
        public virtual string HomeState { get; set; }
        /// <summary>
		/// Home Address (postcode)
		/// </summary>
		/// <value>Value for HomePostcode</value>
        [DataMember(Name="HomePostcode", EmitDefaultValue=false)]
        public virtual string HomePostcode { get; set; }
        /// <summary>
		/// Home Address (Country)
		/// </summary>
		/// <value>Value for HomeCountry</value>
        [DataMember(Name="HomeCountry", EmitDefaultValue=false)]
        public virtual string HomeCountry { get; set; }
        /// <summary>
		/// Postal Address (Street)
		/// </summary>
		/// <value>Value for PostalAddress</value>
        [DataMember(Name="PostalAddress", EmitDefaultValue=false)]
        public virtual string PostalAddress { get; set; }
        /// <summary>
		/// Postal Address (City)
		/// </summary>
		/// <value>Value for PostalCity</value>
        [DataMember(Name="PostalCity", EmitDefaultValue=false)]
        public virtual string PostalCity { get; set; }
        /// <summary>
		/// Postal Address (State)
		/// </summary>
		/// <value>Value for PostalState</value>
        [DataMember(Name="PostalState", EmitDefaultValue=false)]
        public virtual string PostalState { get; set; }
        /// <summary>
		/// Postal Address (postcode)
		/// </summary>
		/// <value>Value for PostalPostcode</value>
        [DataMember(Name="PostalPostcode", EmitDefaultValue=false)]
        public virtual string PostalPostcode { get; set; }
        /// <summary>
		/// Postal Address (Country)
		/// </summary>
		/// <value>Value for PostalCountry</value>
        [DataMember(Name="PostalCountry", EmitDefaultValue=false)]
        public virtual string PostalCountry { get; set; }
        /// <summary>
		/// Date of Birth
		/// </summary>
		/// <value>Value for Birthday</value>
        [DataMember(Name="Birthday", EmitDefaultValue=false)]
        public virtual DateTime? Birthday { get; set; }
        /// <summary>
		/// Gender
		/// </summary>
		/// <value>Value for Gender</value>
        [DataMember(Name="Gender", EmitDefaultValue=false)]
        public virtual string Gender { get; set; }
        /// <summary>
		/// Marital Status
		/// </summary>
		/// <value>Value for MaritalStatus</value>
        [DataMember(Name="MaritalStatus", EmitDefaultValue=false)]
        public virtual string MaritalStatus { get; set; }
        /// <summary>
		/// Location Id
		/// </summary>
		/// <value>Value for LocationId</value>
        [DataMember(Name="LocationId", EmitDefaultValue=false)]
        public virtual long? LocationId { get; set; }
        /// <summary>
		/// Pay Period Id
		/// </summary>
		/// <value>Value for PayPeriodId</value>
        [DataMember(Name="PayPeriodId", EmitDefaultValue=false)]
        public virtual long? PayPeriodId { get; set; }
        /// <summary>
		/// Employment Category
		/// </summary>
		/// <value>Value for EmploymentCategory</value>
        [DataMember(Name="EmploymentCategory", EmitDefaultValue=false)]
        public virtual long? EmploymentCategory { get; set; }
        /// <summary>
		/// Employment Date
		/// </summary>
		/// <value>Value for EmploymentDate</value>
        [DataMember(Name="EmploymentDate", EmitDefaultValue=false)]
        public virtual DateTime? EmploymentDate { get; set; }
        /// <summary>
		/// AwardDate
		/// </summary>
		/// <value>Value for AwardDate</value>
        [DataMember(Name="AwardDate", EmitDefaultValue=false)]
        public virtual DateTime? AwardDate { get; set; }
        /// <summary>
		/// Terminate Date
		/// </summary>
		/// <value>Value for TerminateDate</value>
        [DataMember(Name="TerminateDate", EmitDefaultValue=false)]
        public virtual DateTime? TerminateDate { get; set; }
        /// <summary>
		/// Termination Reason
		/// </summary>
		/// <value>Value for TerminateReason</value>
        [DataMember(Name="TerminateReason", EmitDefaultValue=false)]
        public virtual string TerminateReason { get; set; }
        /// <summary>
		/// Award Key
		/// </summary>
		/// <value>Value for AwardKey</value>
        [DataMember(Name="AwardKey", EmitDefaultValue=false)]
        public virtual string AwardKey { get; set; }
        /// <summary>
		/// Salaried
		/// </summary>
		/// <value>Value for Salaried</value>
        [DataMember(Name="Salaried", EmitDefaultValue=false)]
        public virtual bool? Salaried { get; set; }
        /// <summary>
		/// Tax Key
		/// </summary>
		/// <value>Value for TaxKey</value>
        [DataMember(Name="TaxKey", EmitDefaultValue=false)]
        public virtual string TaxKey { get; set; }
        /// <summary>
		/// SecondaryTaxKey
		/// </summary>
		/// <value>Value for SecondaryTaxKey</value>
        [DataMember(Name="SecondaryTaxKey", EmitDefaultValue=false)]
        public virtual string SecondaryTaxKey { get; set; }
        /// <summary>
		/// TertiaryTaxKey
		/// </summary>
		/// <value>Value for TertiaryTaxKey</value>
        [DataMember(Name="TertiaryTaxKey", EmitDefaultValue=false)]
        public virtual string TertiaryTaxKey { get; set; }
        /// <summary>
		/// ForthTaxKey
		/// </summary>
		/// <value>Value for ForthTaxKey</value>
        [DataMember(Name="ForthTaxKey", EmitDefaultValue=false)]
        public virtual string ForthTaxKey { get; set; }
        /// <summary>
		/// FifthTaxKey
		/// </summary>
		/// <value>Value for FifthTaxKey</value>
        [DataMember(Name="FifthTaxKey", EmitDefaultValue=false)]
        public virtual string FifthTaxKey { get; set; }
        /// <summary>
		/// Tax Adjustment
		/// </summary>
		/// <value>Value for TaxAdjustment</value>
        [DataMember(Name="TaxAdjustment", EmitDefaultValue=false)]
        public virtual double? TaxAdjustment { get; set; }
        /// <summary>
		/// Tax File No
		/// </summary>
		/// <value>Value for TaxFileNo</value>
        [DataMember(Name="TaxFileNo", EmitDefaultValue=false)]
        public virtual string TaxFileNo { get; set; }
        /// <summary>
		/// Can Provide TFN
		/// </summary>
		/// <value>Value for CanProvideTFNToSuperFund</value>
        [DataMember(Name="CanProvideTFNToSuperFund", EmitDefaultValue=false)]
        public virtual bool? CanProvideTFNToSuperFund { get; set; }
        /// <summary>
		/// Non Australian Resident
		/// </summary>
		/// <value>Value for NonAustralianResident</value>
        [DataMember(Name="NonAustralianResident", EmitDefaultValue=false)]
        public virtual bool? NonAustralianResident { get; set; }
        /// <summary>
		/// Time Card Number
		/// </summary>
		/// <value>Value for TimeCardNo</value>
        [DataMember(Name="TimeCardNo", EmitDefaultValue=false)]
        public virtual string TimeCardNo { get; set; }
        /// <summary>
		/// GL Link Number
		/// </summary>
		/// <value>Value for GLCode</value>
        [DataMember(Name="GLCode", EmitDefaultValue=false)]
        public virtual string GLCode { get; set; }
        /// <summary>
		/// Security Pass Number
		/// </summary>
		/// <value>Value for SecurityPassNo</value>
        [DataMember(Name="SecurityPassNo", EmitDefaultValue=false)]
        public virtual string SecurityPassNo { get; set; }
        /// <summary>
		/// User Password
		/// </summary>
		/// <value>Value for UserPassword</value>
        [DataMember(Name="UserPassword", EmitDefaultValue=false)]
        public virtual string UserPassword { get; set; }
        /// <summary>
		/// Photo
		/// </summary>
		/// <value>Value for Photo</value>
        [DataMember(Name="Photo", EmitDefaultValue=false)]
        public virtual byte[] Photo { get; set; }
        /// <summary>
		/// Notes
		/// </summary>
		/// <value>Value for Notes</value>
        [DataMember(Name="Notes", EmitDefaultValue=false)]
        public virtual string Notes { get; set; }
        /// <summary>
		/// Normal Day Hours
		/// </summary>
		/// <value>Value for NormalDayHours</value>
        [DataMember(Name="NormalDayHours", EmitDefaultValue=false)]
        public virtual DateTime? NormalDayHours { get; set; }
        /// <summary>
		/// Use Award
		/// </summary>
		/// <value>Value for NormalDayHoursUseAward</value>
        [DataMember(Name="NormalDayHoursUseAward", EmitDefaultValue=false)]
        public virtual bool? NormalDayHoursUseAward { get; set; }
        /// <summary>
		/// StandardPayHours
		/// </summary>
		/// <value>Value for StandardPayHours</value>
        [DataMember(Name="StandardPayHours", EmitDefaultValue=false)]
        public virtual double? StandardPayHours { get; set; }
        /// <summary>
		/// Standard Pays
		/// </summary>
		/// <value>Value for IsStandardPays</value>
        [DataMember(Name="IsStandardPays", EmitDefaultValue=false)]
        public virtual int? IsStandardPays { get; set; }
        /// <summary>
		/// Default Email
		/// </summary>
		/// <value>Value for DefaultEmail</value>
        [DataMember(Name="DefaultEmail", EmitDefaultValue=false)]
        public virtual string DefaultEmail { get; set; }
        /// <summary>
		/// Use For Payslips
		/// </summary>
		/// <value>Value for DefaultEmailUsedForPayslips</value>
        [DataMember(Name="DefaultEmailUsedForPayslips", EmitDefaultValue=false)]
        public virtual bool? DefaultEmailUsedForPayslips { get; set; }
        /// <summary>
		/// Telephone 1
		/// </summary>
		/// <value>Value for Telephone1</value>
        [DataMember(Name="Telephone1", EmitDefaultValue=false)]
        public virtual string Telephone1 { get; set; }
        /// <summary>
		/// Telephone1Description
		/// </summary>
		/// <value>Value for Telephone1Description</value>
        [DataMember(Name="Telephone1Description", EmitDefaultValue=false)]
        public virtual string Telephone1Description { get; set; }
        /// <summary>
		/// Telephone 2
		/// </summary>
		/// <value>Value for Telephone2</value>
        [DataMember(Name="Telephone2", EmitDefaultValue=false)]
        public virtual string Telephone2 { get; set; }
        /// <summary>
		/// Telephone2Description
		/// </summary>
		/// <value>Value for Telephone2Description</value>
        [DataMember(Name="Telephone2Description", EmitDefaultValue=false)]
        public virtual string Telephone2Description { get; set; }
        /// <summary>
		/// Pay Rate
		/// </summary>
		/// <value>Value for DefaultPayRateKey</value>
        [DataMember(Name="DefaultPayRateKey", EmitDefaultValue=false)]
        public virtual string DefaultPayRateKey { get; set; }
        /// <summary>
		/// DefaultDepartmentId
		/// </summary>
		/// <value>Value for DefaultDepartmentId</value>
        [DataMember(Name="DefaultDepartmentId", EmitDefaultValue=false)]
        public virtual long? DefaultDepartmentId { get; set; }

		
		
        /// <summary>
		/// Default constructor
		/// </summary>
		public WeEmployeeView ()
		{
		
		}

    }
}
