using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace WebApiViewModels.FenteVikPayrollViewModels
{
	/// <summary>
	/// WeEmployee
	/// </summary>
	[DataContract(Name = "WeEmployeeDetailView", Namespace = "https://api.payroll.example/Entities/v2")]
	
    public class WeEmployeeDetailView
    {
        /// <summary>
		/// Id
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
		/// Location
		/// </summary>
		/// <value>Value for Location</value>
        [DataMember(Name="Location", EmitDefaultValue=false)]
        public virtual string Location { get; set; }
        /// <summary>
		/// Pay Period
		/// </summary>
		/// <value>Value for PayPeriod</value>
        [DataMember(Name="PayPeriod", EmitDefaultValue=false)]
        public virtual string PayPeriod { get; set; }
        /// <summary>
		/// Employment Category
		/// </summary>
		/// <value>Value for EmploymentCategory</value>
        [DataMember(Name="EmploymentCategory", EmitDefaultValue=false)]
        public virtual string EmploymentCategory { get; set; }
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
        public virtual float? StandardPayHours { get; set; }
        /// <summary>
		/// Standard Pays
		/// </summary>
		/// <value>Value for IsStandardPays</value>
        [DataMember(Name="IsStandardPays", EmitDefaultValue=false)]
        public virtual bool IsStandardPays { get; set; }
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
        public virtual string DefaultEmailUsedForPayslips { get; set; }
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
		/// DefaultDepartment
		/// </summary>
		/// <value>Value for DefaultDepartment</value>
        [DataMember(Name="DefaultDepartment", EmitDefaultValue=false)]
        public virtual string DefaultDepartment { get; set; }
        /// <summary>
		/// Known As
		/// </summary>
		/// <value>Value for KnownAs</value>
        [DataMember(Name="KnownAs", EmitDefaultValue=false)]
        public virtual string KnownAs { get; set; }
        /// <summary>
		/// Include Tax Free Threshold
		/// </summary>
		/// <value>Value for IncludesTaxFreeThreshold</value>
        [DataMember(Name="IncludesTaxFreeThreshold", EmitDefaultValue=false)]
        public virtual bool? IncludesTaxFreeThreshold { get; set; }
        /// <summary>
		/// Include HELP Debt
		/// </summary>
		/// <value>Value for IncludesHELPDebt</value>
        [DataMember(Name="IncludesHELPDebt", EmitDefaultValue=false)]
        public virtual bool? IncludesHELPDebt { get; set; }
        /// <summary>
		/// Include SFSS Debt
		/// </summary>
		/// <value>Value for IncludesSFSSDebt</value>
        [DataMember(Name="IncludesSFSSDebt", EmitDefaultValue=false)]
        public virtual bool? IncludesSFSSDebt { get; set; }
        /// <summary>
		/// Claims Family Tax Benefit
		/// </summary>
		/// <value>Value for ClaimsFamilyTaxBenefit</value>
        [DataMember(Name="ClaimsFamilyTaxBenefit", EmitDefaultValue=false)]
        public virtual bool? ClaimsFamilyTaxBenefit { get; set; }
        /// <summary>
		/// Flat Rate Threshold
		/// </summary>
		/// <value>Value for FlatRateThreshold</value>
        [DataMember(Name="FlatRateThreshold", EmitDefaultValue=false)]
        public virtual int? FlatRateThreshold { get; set; }
        /// <summary>
		/// TFN Declaration Date
		/// </summary>
		/// <value>Value for TFNDeclarationDate</value>
        [DataMember(Name="TFNDeclarationDate", EmitDefaultValue=false)]
        public virtual DateTime? TFNDeclarationDate { get; set; }
        /// <summary>
		/// Default Pay Rate (Amount)
		/// </summary>
		/// <value>Value for DefaultPayRateAmount</value>
        [DataMember(Name="DefaultPayRateAmount", EmitDefaultValue=false)]
        public virtual double? DefaultPayRateAmount { get; set; }
        /// <summary>
		/// Collection WeEmployeeBank
		/// </summary>
		/// <value>Value for WeEmployeeBank</value>
        [DataMember(Name="WeEmployeeBank", EmitDefaultValue=false)]
        public virtual IList<WeEmployeeBankView> WeEmployeeBank { get; set; }
        /// <summary>
		/// Collection WeEmployeeSuper
		/// </summary>
		/// <value>Value for WeEmployeeSuper</value>
        [DataMember(Name="WeEmployeeSuper", EmitDefaultValue=false)]
        public virtual IList<WeEmployeeSuperView> WeEmployeeSuper { get; set; }
        /// <summary>
		/// Collection WeEmployeeAllowance
		/// </summary>
		/// <value>Value for WeEmployeeAllowance</value>
        [DataMember(Name="WeEmployeeAllowance", EmitDefaultValue=false)]
        public virtual IList<WeEmployeeAllowanceView> WeEmployeeAllowance { get; set; }
        /// <summary>
		/// Collection WeEmployeeLeave
		/// </summary>
		/// <value>Value for WeEmployeeLeave</value>
        [DataMember(Name="WeEmployeeLeave", EmitDefaultValue=false)]
        public virtual IList<WeEmployeeLeaveView> WeEmployeeLeave { get; set; }

		
		
        /// <summary>
		/// Default constructor
		/// </summary>
		public WeEmployeeDetailView ()
		{
		
		}

    }
}
