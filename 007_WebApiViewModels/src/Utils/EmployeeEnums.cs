/*
 * Collects the enums shared by employee and pay views, plus static helpers that turn their members
 * into text or numbers. A DescriptionAttribute gives a member alternate text, which is either
 * display wording or a short code. GetEnumDescription reads that text by reflection and falls back
 * to the member name; ToDescription and ToMeridian pass a generic value or a name string to it.
 * The Id helpers map member-name strings to fixed integers by exact comparison and return -1 when
 * nothing matches, and two helpers turn a bool into 1 or 0.
 */
using System;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations;
using System.Web;



namespace WebApiViewModels.Utils
{
    public class EmployeeEnums
    {
        /// <summary>
        /// Descriptions differ from the numbers: V1 is 0 but describes as "1", and V2 is 1 but
        /// describes as "2".
        /// </summary>
        public enum ApiVersion
        {
            [Description("1")]
            V1,
            [Description("2")]
            V2
        }

        public enum ESuperContributionType
        {
            [Description("Employee")]
            Employee,
            [Description("Employer")]
            Employer,
            [Description("Superannuation Guarantee")]
            SuperannuationGuarantee,
            [Description("Additional Employer")]
            AdditionalEmployer,
            [Description("Additional Employee")]
            AdditionalEmployee,
            [Description("Salary Sacrifice")]
            SalarySacrifice
        }

        /// <summary>
        /// Finds the public field whose name equals value.ToString() and returns its first
        /// Description text, or else the name itself: EPaymentType.ForeignEmployementIncome gives
        /// "F", and EGender.Male gives "Male". The value must be a named member. An undefined
        /// number such as (ELeaveType)9 prints as "9", no field matches, and reading attributes
        /// from the null field fails.
        /// </summary>
        public static string GetEnumDescription(Enum value)
        {
            var fi = value.GetType().GetField(value.ToString());
            var attributes = (DescriptionAttribute[])fi.GetCustomAttributes(typeof(DescriptionAttribute), false);
            return (attributes.Length > 0) ? attributes[0].Description : value.ToString();
        }

        /// <summary>
        /// Boxes the value and casts it to Enum, so TEnum must be an enum type. Another struct such
        /// as int satisfies the constraint but throws InvalidCastException at the cast.
        /// </summary>
        public static string ToDescription<TEnum>(TEnum enumValue) where TEnum : struct
        {
            return EmployeeEnums.GetEnumDescription((Enum)(object)enumValue);
        }

        /// <summary>
        /// Parses a case-sensitive member name or a numeric string into TEnum, then describes it:
        /// ToMeridian&lt;EPaymentType&gt;("LabourHire") gives "001". A null string or unknown name
        /// makes Enum.Parse throw. A numeric string for an undefined value parses, but then fails
        /// in GetEnumDescription.
        /// </summary>
        public static string ToMeridian<TEnum>(string enumValue) where TEnum : struct
        {
            return EmployeeEnums.GetEnumDescription((Enum)Enum.Parse(typeof(TEnum), enumValue));
        }

        /// <summary>
        /// Explicit values pin each member's number, so reordering the members does not change what
        /// 0, 1 and 2 mean.
        /// </summary>
        public enum EChangeType
        {
            Add = 0,
            Change = 1,
            Delete = 2
        }

        public enum EChangeStatus
        {
            Received = 0,
            PickedUp = 1,
            PickUpFailed = 2,
            Implemented = 3,
            Rejected = 4,
            Suppressed = 5,
            Error = 6
        }
        

        /// <summary>
        /// Has no descriptions, so GetEnumDescription returns the bare names "Male", "Female" and
        /// "Other".
        /// </summary>
        public enum EGender
        {
            Male,
            Female,
            Other
        }

        public enum EEarningsType
        {
            Taxable,
            Exempt,
            [Description("Specify Rate")]
            SpecifyRate
        }

        public enum EGenerateAutoPay
        {
            Yes,
            No,
            Suspend
        }

        public enum ELeaveStatus
        {
            Applied,
            Approved,
            Cancelled,
            Declined
        }

        public enum ELeaveType
        {
            [Description("Sick Leave")]
            SickLeave,
            [Description("Annual Leave")]
            AnnualLeave,
            [Description("Long Service Leave")]
            LongServiceLeave,
            [Description("Other Leave")]
            OtherLeave,
            [Description("User Defined Leave")]
            UserDefinedLeave
        }

        /// <summary>
        /// Divorced is fixed at 0 and the rest follow in order: Married 1, NotApplicable 2, Single
        /// 3, Widowed 4.
        /// </summary>
        public enum EMaritalStatus
        {
            Divorced = 0,
            Married,
            [Description("Not Applicable")]
            NotApplicable,
            Single,
            Widowed
        }

        public enum EPaymentMethod
        {
            Envelope = 0,
            [Description("Direct Deposit")]
            DirectDeposit,
            [Description("Transfer EFT")]
            TransferEFT,
            [Description("Advice Only")]
            AdviceOnly
        }
        /// <summary>
        /// The descriptions are codes rather than display text: VoluntaryAgreement describes as
        /// "003", while its enum number is 2.
        /// </summary>
        public enum EPaymentType
        {
            [Description("001")]
            LabourHire = 0,
            [Description("002")]
            OtherSpecifiedPayment,
            [Description("003")]
            VoluntaryAgreement,
            [Description("004")]
            PersonalServicesIncome,
            [Description("F")]
            ForeignEmployementIncome,
            [Description("J")]
            JointPetroleumDevArea
        }

        /// <summary>
        /// Numbered implicitly from 0 in declaration order, EmployeeDetails 0 through PayClasses
        /// 44. Inserting a member anywhere but the end renumbers every later one.
        /// </summary>
        public enum ESignalRRequestType
        {
            EmployeeDetails,
            EmployeeBasic,
            InfoService,
            ChangedEmployees,
            ChangedEmployeeBasic,
            EmployeeLeaveBalances,
            PollEmployee,
            PollLeave,
            TransImport,
            EmployeeTransSummary,
            PayAdvicePDF,
            PayAdvicePDFSingle,
            PayAdviceSummary,
            PaymentSummaryPDFSingle,
            PaymentSummaryPDFList,
            PaymentSummaryData,
            EmployeeWorkDays,
            EmployeeLeaveForecasts,
            LeaveApplication,
            LeaveApplicationRef,
            LeavePlanning,
            LeaveReason,
            CompanyDefaultSuper,
            PayrollDatabaseCountry,
            EmployeeLeaveForecastsList,
            EmployeeUnpaidLeaveBalances,
            NzStudentLoan,
            EmployeeCodeChanges,
            EmployeesDeletedSince,
            WeChangedEmployees,
            WePostChangedEmployees,
            WeGetChangedEmployees,
            WeEmployeeBasic,
            WeEmployeeDetails,
            WeChangedEmployeeBasic,
            WeChangedEmployeeDetail,
            EmployeeCheck,
            PayAdviceSummaryChangedSince,
            EmployeeLeaveBalancesChangedSince,
            EmployeesLeaveBalances,
            EmployeeLeaveBalancesChangedSinceForAllEmployees,
            PayAdviceSummaryChangedSinceForAllEmployees,
            AnnualisedSalImportHeader,
            AddDeds,
            PayClasses
        }

        public enum ETfnForSuper
        {
            [Description("Yes")]
            Yes,
            [Description("No")]
            No,
            [Description("Supplied To Fund")]
            SuppliedToFund
        }
        /// <summary>
        /// Returns 0 to 3 for the first four leave types, matching their enum numbers, but 6 for
        /// UserDefinedLeave, whose enum number is 4. A plain int cast therefore cannot replace this
        /// method, and any other value returns -1.
        /// </summary>
        public static int LeaveTypeId(ELeaveType leaveType)
        {
            if(leaveType == ELeaveType.SickLeave)
            {
                return 0;
            }
            else if (leaveType == ELeaveType.AnnualLeave)
            {
                return 1;
            }
            else if (leaveType == ELeaveType.LongServiceLeave)
            {
                return 2;
            }
            else if (leaveType == ELeaveType.OtherLeave)
            {
                return 3;
            }
            else if (leaveType == ELeaveType.UserDefinedLeave)
            {
                return 6;
            }
            return -1;
        }

        /// <summary>
        /// Compares against member names with case-sensitive equality: "AnnualLeave" gives 1, but
        /// "Annual Leave", "annualleave" or null give -1. Results match the enum overload.
        /// </summary>
        public static int LeaveTypeId(string leaveType)
        {
            if (leaveType == ELeaveType.SickLeave.ToString())
            {
                return 0;
            }
            else if (leaveType == ELeaveType.AnnualLeave.ToString())
            {
                return 1;
            }
            else if (leaveType == ELeaveType.LongServiceLeave.ToString())
            {
                return 2;
            }
            else if (leaveType == ELeaveType.OtherLeave.ToString())
            {
                return 3;
            }
            else if (leaveType == ELeaveType.UserDefinedLeave.ToString())
            {
                return 6;
            }
            return -1;
        }
        /// <summary>
        /// The descriptions hold the same digits that EWeEmploymentCategoryId returns, so PartTime
        /// gives "1" by one route and 1 by the other.
        /// </summary>
        public enum EWeEmploymentCategory
        {
            [Description("0")]
            FullTime, 
            [Description("1")]
            PartTime, 
            [Description("2")]
            Casual
        }

        /// <summary>
        /// Matches member names only: "Casual" gives 2, while its description "2" or any other text
        /// gives -1.
        /// </summary>
        public static int EWeEmploymentCategoryId(string weEmploymentCategory)
        {
            if (weEmploymentCategory == EWeEmploymentCategory.FullTime.ToString())
            {
                return 0;
            }
            else if (weEmploymentCategory == EWeEmploymentCategory.PartTime.ToString())
            {
                return 1;
            }
            else if (weEmploymentCategory == EWeEmploymentCategory.Casual.ToString())
            {
                return 2;
            }
            return -1;
        }

        public enum EWeGender
        {
            [Description("M")]
            Male,
            [Description("F")]
            Female,
            [Description("I")]
            Intersex,
            [Description("O")]
            Other
        }

        /// <summary>
        /// Description holds the digit that EWePayMethodId also returns, and Display(Name) holds
        /// the word. GetEnumDescription reads only Description, so Bank describes as "2".
        /// </summary>
        public enum EWePayMethod
        {
            [Description("0")]
            [Display(Name = "Cash")]
            Cash,
            [Description("1")]
            [Display(Name = "Cheque")]
            Cheque,
            [Description("2")]
            [Display(Name = "Bank")]
            Bank
        }

        /// <summary>
        /// Follows the same numbers as the descriptions of EWePayMethod: "Cheque" gives 1, and
        /// anything unmatched, including null, gives -1.
        /// </summary>
        public static int EWePayMethodId(string weBankPayMethodId)
        {
            if (weBankPayMethodId == EWePayMethod.Cash.ToString())
            {
                return 0;
            }
            else if (weBankPayMethodId == EWePayMethod.Cheque.ToString())
            {
                return 1;
            }
            else if (weBankPayMethodId == EWePayMethod.Bank.ToString())
            {
                return 2;
            }
            return -1;
        }

        /// <summary>
        /// Maps true to 1 and false to 0; EWeallowancePayAlwasy below does the same.
        /// </summary>
        public static int EWeBankActive(bool weAllowActive)
        {
            if(weAllowActive == true)
            {
                return 1;
            }
            return 0;
        }

        /// <summary>
        /// The only member is ESS, with value 5. So default(EWeSourceID) is 0, which has no name,
        /// and GetEnumDescription fails on it.
        /// </summary>
        public enum EWeSourceID
        {
            ESS = 5
        }

        /// <summary>
        /// Explicit numbers 0 to 5. Both describes as "Yes" and Neither as "No", so their
        /// descriptions do not follow their names.
        /// </summary>
        public enum EAboriginalTorresStrait
        {
            [Description("Unknown")]
            Unknown = 0, 
            [Description("Aboriginal")]
            Aboriginal = 1, 
            [Description("Torres Strait Islander")]
            Islander = 2, 
            [Description("Declined")]
            Declined = 3,
            [Description("Yes")]
            Both = 4,
            [Description("No")]
            Neither = 5
        }

        public static int EWeallowancePayAlwasy(bool weAllowPayAlways)
        {
            if (weAllowPayAlways == true)
            {
                return 1;
            }
            return 0;
        }
        /// <summary>
        /// Numbered from Defacto as 0, so shared names carry different numbers than in
        /// EMaritalStatus: Divorced is 1 here and 0 there. Convert between the two by name, not by
        /// casting.
        /// </summary>
        public enum EWeMaritalStatus
        {
            [Description("Defacto")]
            Defacto,
            [Description("Divorced")]
            Divorced,
            [Description("Married")]
            Married,
            [Description("Single")]
            Single,
            [Description("Widowed")]
            Widowed,
            [Description("Unknown")]
            Unknown
        }


        /// <summary>
        /// Shares names and descriptions with the last four ESuperContributionType members, but not
        /// their numbers: SuperannuationGuarantee is 0 here and 2 there.
        /// </summary>
        public enum EWeContributionType
        {
            [Description("Superannuation Guarantee")]
            SuperannuationGuarantee,
            [Description("Additional Employer")]
            AdditionalEmployer,
            [Description("Additional Employee")]
            AdditionalEmployee,
            [Description("Salary Sacrifice")]
            SalarySacrifice
        }

        public enum EWeContributionTypeAdditional
        {
            Personal,
            Spouse,
            Child,
            Other,
            Voluntary,
            Award
        }

        /// <summary>
        /// Returns each member's own enum number for its exact name, e.g. "AdditionalEmployee"
        /// gives 2. The description text "Additional Employee" does not match and gives -1.
        /// </summary>
        public static int EWeContributionTypeId(string weSuperContributionType)
        {
            if (weSuperContributionType == EWeContributionType.SuperannuationGuarantee.ToString())
            {
                return 0;
            }
            else if (weSuperContributionType == EWeContributionType.AdditionalEmployer.ToString())
            {
                return 1;
            }
            else if (weSuperContributionType == EWeContributionType.AdditionalEmployee.ToString())
            {
                return 2;
            }
            else if (weSuperContributionType == EWeContributionType.SalarySacrifice.ToString())
            {
                return 3;
            }
            return -1;
        }

        public enum EBasisOfPayment
        {
            [Description("Full-time")]
            FullTime,
            [Description("Part-time")]
            PartTime,
            [Description("Casual")]
            Casual,
            [Description("Business / Personal Services")]
            Services,
            [Description("Pension / Annuity")]
            PensionAnnuity
        }

        public enum EAutopayType
        {
            [Description("Normal Hours Paid")]
            NormalHoursPaid,
            [Description("Work Planner Hours")]
            WorkPlannerHours
        }
    }
}
