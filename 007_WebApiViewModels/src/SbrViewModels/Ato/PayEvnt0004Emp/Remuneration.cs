using System.Xml.Serialization;

namespace WebApiViewModels.SbrViewModels.Ato.PayEvnt0004Emp
{
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://www.sbr.gov.au/ato/payevntemp")]

    public class Remuneration
    {

        private string incomeStreamTypeCField;

        private string addressDetailsCountryCField;

        private decimal? incomeTaxPayAsYouGoWithholdingTaxWithheldAField;

        private bool incomeTaxPayAsYouGoWithholdingTaxWithheldAFieldSpecified;

        private decimal? incomeTaxForeignWithholdingAField;

        private bool incomeTaxForeignWithholdingAFieldSpecified;

        private decimal? individualNonBusinessExemptForeignEmploymentIncomeAField;

        private bool individualNonBusinessExemptForeignEmploymentIncomeAFieldSpecified;

        private decimal? grossAField;

        private bool grossAFieldSpecified;

        private PaidLeave[] paidLeaveCollectionField;

        private Allowance[] allowanceCollectionField;

        private decimal? overtimePaymentAField;

        private bool overtimePaymentAFieldSpecified;

        private decimal? grossBonusesAndCommissionsAField;

        private bool grossBonusesAndCommissionsAFieldSpecified;

        private decimal? grossDirectorsFeesAField;

        private bool grossDirectorsFeesAFieldSpecified;

        private decimal? individualNonBusinessCommunityDevelopmentEmploymentProjectAField;

        private bool individualNonBusinessCommunityDevelopmentEmploymentProjectAFieldSpecified;

        private SalarySacrifice[] salarySacrificeCollectionField;

        private LumpSum[] lumpSumCollectionField;

        private EmploymentTerminationPayment[] employmentTerminationPaymentCollectionField;

        /// <remarks/>
        public string IncomeStreamTypeC
        {
            get
            {
                return this.incomeStreamTypeCField;
            }
            set
            {
                this.incomeStreamTypeCField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(IsNullable = true)]
        public string AddressDetailsCountryC
        {
            get
            {
                return this.addressDetailsCountryCField;
            }
            set
            {
                this.addressDetailsCountryCField = value;
            }
        }

        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool AddressDetailsCountryCSpecified
        {
            get
            {
                return this.addressDetailsCountryCField != "";
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(IsNullable = true)]
        public decimal? IncomeTaxPayAsYouGoWithholdingTaxWithheldA
        {
            get
            {
                return this.incomeTaxPayAsYouGoWithholdingTaxWithheldAField;
            }
            set
            {
                this.incomeTaxPayAsYouGoWithholdingTaxWithheldAField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool IncomeTaxPayAsYouGoWithholdingTaxWithheldASpecified
        {
            get
            {
                return this.incomeTaxPayAsYouGoWithholdingTaxWithheldAFieldSpecified;
            }
            set
            {
                this.incomeTaxPayAsYouGoWithholdingTaxWithheldAFieldSpecified = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(IsNullable = true)]
        public decimal? IncomeTaxForeignWithholdingA
        {
            get
            {
                return this.incomeTaxForeignWithholdingAField;
            }
            set
            {
                this.incomeTaxForeignWithholdingAField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool IncomeTaxForeignWithholdingASpecified
        {
            get
            {
                return this.incomeTaxForeignWithholdingAFieldSpecified;
            }
            set
            {
                this.incomeTaxForeignWithholdingAFieldSpecified = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(IsNullable = true)]
        public decimal? IndividualNonBusinessExemptForeignEmploymentIncomeA
        {
            get
            {
                return this.individualNonBusinessExemptForeignEmploymentIncomeAField;
            }
            set
            {
                this.individualNonBusinessExemptForeignEmploymentIncomeAField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool IndividualNonBusinessExemptForeignEmploymentIncomeASpecified
        {
            get
            {
                return this.individualNonBusinessExemptForeignEmploymentIncomeAFieldSpecified;
            }
            set
            {
                this.individualNonBusinessExemptForeignEmploymentIncomeAFieldSpecified = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(IsNullable = true)]
        public decimal? GrossA
        {
            get
            {
                return this.grossAField;
            }
            set
            {
                this.grossAField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool GrossASpecified
        {
            get
            {
                return this.grossAFieldSpecified;
            }
            set
            {
                this.grossAFieldSpecified = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlArrayItemAttribute(IsNullable = false)]
        public PaidLeave[] PaidLeaveCollection
        {
            get
            {
                return this.paidLeaveCollectionField;
            }
            set
            {
                this.paidLeaveCollectionField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlArrayItemAttribute(IsNullable = false)]
        public Allowance[] AllowanceCollection
        {
            get
            {
                return this.allowanceCollectionField;
            }
            set
            {
                this.allowanceCollectionField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(IsNullable = true)]
        public decimal? OvertimePaymentA
        {
            get
            {
                return this.overtimePaymentAField;
            }
            set
            {
                this.overtimePaymentAField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool OvertimePaymentASpecified
        {
            get
            {
                return this.overtimePaymentAFieldSpecified;
            }
            set
            {
                this.overtimePaymentAFieldSpecified = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(IsNullable = true)]
        public decimal? GrossBonusesAndCommissionsA
        {
            get
            {
                return this.grossBonusesAndCommissionsAField;
            }
            set
            {
                this.grossBonusesAndCommissionsAField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool GrossBonusesAndCommissionsASpecified
        {
            get
            {
                return this.grossBonusesAndCommissionsAFieldSpecified;
            }
            set
            {
                this.grossBonusesAndCommissionsAFieldSpecified = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(IsNullable = true)]
        public decimal? GrossDirectorsFeesA
        {
            get
            {
                return this.grossDirectorsFeesAField;
            }
            set
            {
                this.grossDirectorsFeesAField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool GrossDirectorsFeesASpecified
        {
            get
            {
                return this.grossDirectorsFeesAFieldSpecified;
            }
            set
            {
                this.grossDirectorsFeesAFieldSpecified = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(IsNullable = true)]
        public decimal? IndividualNonBusinessCommunityDevelopmentEmploymentProjectA
        {
            get
            {
                return this.individualNonBusinessCommunityDevelopmentEmploymentProjectAField;
            }
            set
            {
                this.individualNonBusinessCommunityDevelopmentEmploymentProjectAField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool IndividualNonBusinessCommunityDevelopmentEmploymentProjectASpecified
        {
            get
            {
                return this.individualNonBusinessCommunityDevelopmentEmploymentProjectAFieldSpecified;
            }
            set
            {
                this.individualNonBusinessCommunityDevelopmentEmploymentProjectAFieldSpecified = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlArrayItemAttribute(IsNullable = false)]
        public SalarySacrifice[] SalarySacrificeCollection
        {
            get
            {
                return this.salarySacrificeCollectionField;
            }
            set
            {
                this.salarySacrificeCollectionField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlArrayItemAttribute(IsNullable = false)]
        public LumpSum[] LumpSumCollection
        {
            get
            {
                return this.lumpSumCollectionField;
            }
            set
            {
                this.lumpSumCollectionField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlArrayItemAttribute(IsNullable = false)]
        public EmploymentTerminationPayment[] EmploymentTerminationPaymentCollection
        {
            get
            {
                return this.employmentTerminationPaymentCollectionField;
            }
            set
            {
                this.employmentTerminationPaymentCollectionField = value;
            }
        }
    }
}
