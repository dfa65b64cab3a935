/*
 * Supplies SQL text to the rest of the program through read-only static properties. Most
 * properties read a string from the project's generated resources on first access, keep it in a
 * private static field and return that field on later calls. Because the test is
 * string.IsNullOrEmpty, a null or empty value is fetched again on every access. Two properties
 * return SQL written inline instead: an employee query filtered by a list of ids, and a script
 * that installs a change-tracking table, an index and four triggers only where they are missing.
 * The properties share no state, and no call order is required.
 */
using DorriRex.Properties;
using System.Diagnostics.CodeAnalysis;

namespace DorriRex.Utils
{
    /// <summary>
    /// A helper static class that holds all the Resource sql scripts used in the application.
    /// Added to avoid duplicates and allow for easy configuration
    /// </summary>
    [ExcludeFromCodeCoverage]
    public static class ResourceHelper
    {
        /// <summary>
        /// Backing cache for SpAPIEmployeeView. It is null until the first read of the property,
        /// then holds whatever the resource returned.
        /// </summary>
        private static string _spAPIEmployeeView;
        /// <summary>
        /// This getter shows the lazy pattern used by every resource-backed property here. The
        /// first call copies the resource string into the field, and later calls return the field
        /// without touching the resource.
        /// </summary>
        public static string SpAPIEmployeeView
        {
            get
            {
                // IsNullOrEmpty, not a plain null check, decides whether to read. An empty
                // resource value is therefore never treated as cached, and the resource is read
                // again on each access until it yields text.
                if (string.IsNullOrEmpty(_spAPIEmployeeView))
                {
                    // There is no lock. Two threads arriving here together each read the resource
                    // and assign, and the later assignment wins. Both still return a value read
                    // from the same resource entry.
                    _spAPIEmployeeView = Resources.spAPIEmployeeView;
                }
                // Returns the field itself. After the first non-empty read, callers receive the
                // same string instance on every call.
                return _spAPIEmployeeView;
            }
        }

        /// <summary>
        /// Cache for PvAPIEmployeeDetailView. Static reference fields start as null, so the first
        /// call to the getter always goes to the resource.
        /// </summary>
        private static string _pvAPIEmployeeDetailView;
        public static string PvAPIEmployeeDetailView
        {
            get
            {
                // A null or empty field triggers a read of pvAPIEmployeeDetailView. Any other
                // value is returned unchanged.
                if (string.IsNullOrEmpty(_pvAPIEmployeeDetailView))
                {
                    _pvAPIEmployeeDetailView = Resources.pvAPIEmployeeDetailView;
                }
                return _pvAPIEmployeeDetailView;
            }
        }

        /// <summary>
        /// Cache for PvAPIEmployeeLeaveView. There is no setter, so nothing outside this class can
        /// clear it once it is filled.
        /// </summary>
        private static string _pvAPIEmployeeLeaveView;
        public static string PvAPIEmployeeLeaveView
        {
            get
            {
                // Whatever the first non-empty read returns is kept for the life of the process.
                // Later changes to what the resource would return are not seen here.
                if (string.IsNullOrEmpty(_pvAPIEmployeeLeaveView))
                {
                    _pvAPIEmployeeLeaveView = Resources.pvAPIEmployeeLeaveView;
                }
                return _pvAPIEmployeeLeaveView;
            }
        }

        /// <summary>
        /// Cache for SpFinaliseGetEmpLeaveBalances. Trace: the first call finds it null, copies
        /// Resources.spFinaliseGetEmpLeaveBalances into it and returns that text. A second call
        /// finds it non-empty and skips the resource.
        /// </summary>
        private static string _spFinaliseGetEmpLeaveBalances;
        public static string SpFinaliseGetEmpLeaveBalances
        {
            get
            {
                if (string.IsNullOrEmpty(_spFinaliseGetEmpLeaveBalances))
                {
                    // Resources.spFinaliseGetEmpLeaveBalances is a member access. Renaming or
                    // removing that resource entry therefore breaks the build at this line, not at
                    // run time.
                    _spFinaliseGetEmpLeaveBalances = Resources.spFinaliseGetEmpLeaveBalances;
                }
                return _spFinaliseGetEmpLeaveBalances;
            }
        }

        /// <summary>
        /// Cache for SpAPIGetTotalUnprocessedHours.
        /// </summary>
        private static string _spAPIGetTotalUnprocessedHours;
        public static string SpAPIGetTotalUnprocessedHours
        {
            get
            {
                // If the resource itself returns null, the field stays null and the getter returns
                // null. Callers cannot assume this script is non-null.
                if (string.IsNullOrEmpty(_spAPIGetTotalUnprocessedHours))
                {
                    _spAPIGetTotalUnprocessedHours = Resources.spAPIGetTotalUnprocessedHours;
                }
                return _spAPIGetTotalUnprocessedHours;
            }
        }

        /// <summary>
        /// Cache for SpGetUnpaidLeaveFinaliseBalance. After the first non-empty read, each access
        /// costs only a field load and a length check.
        /// </summary>
        private static string _spGetUnpaidLeaveFinaliseBalance;
        public static string SpGetUnpaidLeaveFinaliseBalance
        {
            get
            {
                if (string.IsNullOrEmpty(_spGetUnpaidLeaveFinaliseBalance))
                {
                    // The assignment happens before the return, so the caller that triggers the
                    // load gets the freshly stored value, not a second resource read.
                    _spGetUnpaidLeaveFinaliseBalance = Resources.spGetUnpaidLeaveFinaliseBalance;
                }
                return _spGetUnpaidLeaveFinaliseBalance;
            }
        }

        /// <summary>
        /// The property, its field and its resource key share one name, apart from the leading
        /// underscore and the case of the first letter. Keep the three aligned when adding another
        /// script.
        /// </summary>
        private static string _pvAPIEmployeeAddRateView;
        public static string PvAPIEmployeeAddRateView
        {
            get
            {
                // Same guard as the other resource-backed getters: an empty string here means the
                // resource has not yet produced text, not that the script is intentionally blank.
                if (string.IsNullOrEmpty(_pvAPIEmployeeAddRateView))
                {
                    _pvAPIEmployeeAddRateView = Resources.pvAPIEmployeeAddRateView;
                }
                return _pvAPIEmployeeAddRateView;
            }
        }

        /// <summary>
        /// Cache for PvAPIEmployeeSuperContView, filled on first access from
        /// pvAPIEmployeeSuperContView.
        /// </summary>
        private static string _pvAPIEmployeeSuperContView;
        public static string PvAPIEmployeeSuperContView
        {
            get
            {
                if (string.IsNullOrEmpty(_pvAPIEmployeeSuperContView))
                {
                    // Only this getter writes the field, so the field holds either null, an empty
                    // string or the resource text.
                    _pvAPIEmployeeSuperContView = Resources.pvAPIEmployeeSuperContView;
                }
                return _pvAPIEmployeeSuperContView;
            }
        }

        /// <summary>
        /// Cache for SpAPIPayAdviceSummaryView.
        /// </summary>
        private static string _spAPIPayAdviceSummaryView;
        public static string SpAPIPayAdviceSummaryView
        {
            get
            {
                // Because the resource read is deferred until here, a missing or failing resource
                // surfaces only when this property is first used, not when the class is loaded.
                if (string.IsNullOrEmpty(_spAPIPayAdviceSummaryView))
                {
                    _spAPIPayAdviceSummaryView = Resources.spAPIPayAdviceSummaryView;
                }
                return _spAPIPayAdviceSummaryView;
            }
        }

        /// <summary>
        /// Cache for PvAPIPayEvnt0002EmpDeductionItem. The 0002, 0003 and 0004 groups below each
        /// have their own field and resource entry, so they load independently of one another.
        /// </summary>
        private static string _pvAPIPayEvnt0002EmpDeductionItem;
        public static string PvAPIPayEvnt0002EmpDeductionItem
        {
            get
            {
                // Reading one PayEvnt property does not load any sibling property; each field
                // fills only when its own getter runs.
                if (string.IsNullOrEmpty(_pvAPIPayEvnt0002EmpDeductionItem))
                {
                    _pvAPIPayEvnt0002EmpDeductionItem = Resources.pvAPIPayEvnt0002EmpDeductionItem;
                }
                return _pvAPIPayEvnt0002EmpDeductionItem;
            }
        }

        /// <summary>
        /// Cache for PvAPIEmployeeView. It is separate from _spAPIEmployeeView, and the two names
        /// differ only in their prefix, so take care to pick the right one.
        /// </summary>
        private static string _pvAPIEmployeeView;
        public static string PvAPIEmployeeView
        {
            get
            {
                // An empty resource value keeps this branch taken on every call, so an empty entry
                // costs a resource read each time.
                if (string.IsNullOrEmpty(_pvAPIEmployeeView))
                {
                    _pvAPIEmployeeView = Resources.pvAPIEmployeeView;
                }
                return _pvAPIEmployeeView;
            }
        }

        /// <summary>
        /// Cache for PvAPIEmployeeEmailView.
        /// </summary>
        private static string _pvAPIEmployeeEmailView;
        public static string PvAPIEmployeeEmailView
        {
            get
            {
                if (string.IsNullOrEmpty(_pvAPIEmployeeEmailView))
                {
                    // Reads pvAPIEmployeeEmailView once it is needed. The stored string is
                    // returned as is, with no trimming or formatting.
                    _pvAPIEmployeeEmailView = Resources.pvAPIEmployeeEmailView;
                }
                return _pvAPIEmployeeEmailView;
            }
        }

        /// <summary>
        /// Cache for PvAPIEmployeeAddDedView, loaded lazily like its neighbours.
        /// </summary>
        private static string _pvAPIEmployeeAddDedView;
        public static string PvAPIEmployeeAddDedView
        {
            get
            {
                if (string.IsNullOrEmpty(_pvAPIEmployeeAddDedView))
                {
                    // The field is assigned directly, with no compare-exchange. Concurrent first
                    // callers may each perform the read, and both end with text from
                    // pvAPIEmployeeAddDedView.
                    _pvAPIEmployeeAddDedView = Resources.pvAPIEmployeeAddDedView;
                }
                return _pvAPIEmployeeAddDedView;
            }
        }

        /// <summary>
        /// Cache for PvAPIEmployeeBankView.
        /// </summary>
        private static string _pvAPIEmployeeBankView;
        public static string PvAPIEmployeeBankView
        {
            get
            {
                if (string.IsNullOrEmpty(_pvAPIEmployeeBankView))
                {
                    // The text is taken from the resource exactly as stored. Any parameters it
                    // expects must be supplied by the code that executes it.
                    _pvAPIEmployeeBankView = Resources.pvAPIEmployeeBankView;
                }
                return _pvAPIEmployeeBankView;
            }
        }

        /// <summary>
        /// Cache for PvAPITfnd0003TfnDecView.
        /// </summary>
        private static string _pvAPITfnd0003TfnDecView;
        public static string PvAPITfnd0003TfnDecView
        {
            get
            {
                // Null and empty are handled alike here, so neither value can be cached.
                if (string.IsNullOrEmpty(_pvAPITfnd0003TfnDecView))
                {
                    _pvAPITfnd0003TfnDecView = Resources.pvAPITfnd0003TfnDecView;
                }
                return _pvAPITfnd0003TfnDecView;
            }
        }

        /// <summary>
        /// Cache for PvAPITfnd0003PayrollCompanyView. It is independent of the TfnDec entry above,
        /// even though the two names share a prefix.
        /// </summary>
        private static string _pvAPITfnd0003PayrollCompanyView;
        public static string PvAPITfnd0003PayrollCompanyView
        {
            get
            {
                if (string.IsNullOrEmpty(_pvAPITfnd0003PayrollCompanyView))
                {
                    // Loads pvAPITfnd0003PayrollCompanyView on the first access whose field is
                    // null or empty.
                    _pvAPITfnd0003PayrollCompanyView = Resources.pvAPITfnd0003PayrollCompanyView;
                }
                return _pvAPITfnd0003PayrollCompanyView;
            }
        }

        /// <summary>
        /// Cache for SpAPIAllPaymentSummaryDataView.
        /// </summary>
        private static string _spAPIAllPaymentSummaryDataView;
        public static string SpAPIAllPaymentSummaryDataView
        {
            get
            {
                if (string.IsNullOrEmpty(_spAPIAllPaymentSummaryDataView))
                {
                    // The resource entry name starts with a lowercase letter while the property
                    // starts with an uppercase one. Only the field and resource key use the
                    // lowercase form.
                    _spAPIAllPaymentSummaryDataView = Resources.spAPIAllPaymentSummaryDataView;
                }
                return _spAPIAllPaymentSummaryDataView;
            }
        }

        /// <summary>
        /// Cache for SpAPIPaymentSummaryDataPDFIdsView.
        /// </summary>
        private static string _spAPIPaymentSummaryDataPDFIdsView;
        public static string SpAPIPaymentSummaryDataPDFIdsView
        {
            get
            {
                // After the first non-empty read this check is always false, and the getter
                // reduces to returning the field.
                if (string.IsNullOrEmpty(_spAPIPaymentSummaryDataPDFIdsView))
                {
                    _spAPIPaymentSummaryDataPDFIdsView = Resources.spAPIPaymentSummaryDataPDFIdsView;
                }
                return _spAPIPaymentSummaryDataPDFIdsView;
            }
        }

        /// <summary>
        /// Cache for SpAPIPaymentSummaryPDFView.
        /// </summary>
        private static string _spAPIPaymentSummaryPDFView;
        public static string SpAPIPaymentSummaryPDFView
        {
            get
            {
                if (string.IsNullOrEmpty(_spAPIPaymentSummaryPDFView))
                {
                    // Reads spAPIPaymentSummaryPDFView. It is a different entry from the
                    // DataPDFIds and SinglePaymentSummaryPDF scripts around it.
                    _spAPIPaymentSummaryPDFView = Resources.spAPIPaymentSummaryPDFView;
                }
                return _spAPIPaymentSummaryPDFView;
            }
        }

        /// <summary>
        /// Cache for SpAPISinglePaymentSummaryPDFView.
        /// </summary>
        private static string _spAPISinglePaymentSummaryPDFView;
        public static string SpAPISinglePaymentSummaryPDFView
        {
            get
            {
                // The same lazy guard applies: the resource is consulted until it returns a
                // non-empty string.
                if (string.IsNullOrEmpty(_spAPISinglePaymentSummaryPDFView))
                {
                    _spAPISinglePaymentSummaryPDFView = Resources.spAPISinglePaymentSummaryPDFView;
                }
                return _spAPISinglePaymentSummaryPDFView;
            }
        }

        /// <summary>
        /// Cache for PvAPIPayEvnt0003EmpByLocation.
        /// </summary>
        private static string _pvAPIPayEvnt0003EmpByLocation;
        public static string PvAPIPayEvnt0003EmpByLocation
        {
            get
            {
                if (string.IsNullOrEmpty(_pvAPIPayEvnt0003EmpByLocation))
                {
                    // Reads pvAPIPayEvnt0003EmpByLocation. The 0002 and 0004 ByLocation properties
                    // read their own separate entries.
                    _pvAPIPayEvnt0003EmpByLocation = Resources.pvAPIPayEvnt0003EmpByLocation;
                }
                return _pvAPIPayEvnt0003EmpByLocation;
            }
        }

        /// <summary>
        /// Cache for PvAPIPayEvnt0003EmpEtp.
        /// </summary>
        private static string _pvAPIPayEvnt0003EmpEtp;
        public static string PvAPIPayEvnt0003EmpEtp
        {
            get
            {
                // A failed resource lookup would leave the field unchanged, so a later call tries
                // again.
                if (string.IsNullOrEmpty(_pvAPIPayEvnt0003EmpEtp))
                {
                    _pvAPIPayEvnt0003EmpEtp = Resources.pvAPIPayEvnt0003EmpEtp;
                }
                return _pvAPIPayEvnt0003EmpEtp;
            }
        }

        /// <summary>
        /// Cache for PvAPIPayEvnt0003, the base entry of the 0003 group. It is loaded independently
        /// of the Emp, EmpDeductionItem and EmpAllowanceItem entries that follow.
        /// </summary>
        private static string _pvAPIPayEvnt0003;
        public static string PvAPIPayEvnt0003
        {
            get
            {
                if (string.IsNullOrEmpty(_pvAPIPayEvnt0003))
                {
                    // The assignment stores a reference to the resource string; later reads return
                    // that same reference.
                    _pvAPIPayEvnt0003 = Resources.pvAPIPayEvnt0003;
                }
                return _pvAPIPayEvnt0003;
            }
        }

        /// <summary>
        /// Cache for PvAPIPayEvnt0003Emp.
        /// </summary>
        private static string _pvAPIPayEvnt0003Emp;
        public static string PvAPIPayEvnt0003Emp
        {
            get
            {
                // This getter has the same first-call and repeat-call behaviour as
                // SpAPIEmployeeView at the top of the class.
                if (string.IsNullOrEmpty(_pvAPIPayEvnt0003Emp))
                {
                    _pvAPIPayEvnt0003Emp = Resources.pvAPIPayEvnt0003Emp;
                }
                return _pvAPIPayEvnt0003Emp;
            }
        }

        /// <summary>
        /// Cache for PvAPIPayEvnt0003EmpDeductionItem.
        /// </summary>
        private static string _pvAPIPayEvnt0003EmpDeductionItem;
        public static string PvAPIPayEvnt0003EmpDeductionItem
        {
            get
            {
                if (string.IsNullOrEmpty(_pvAPIPayEvnt0003EmpDeductionItem))
                {
                    // Reads pvAPIPayEvnt0003EmpDeductionItem, not the 0002 or 0004 entry of the
                    // same suffix.
                    _pvAPIPayEvnt0003EmpDeductionItem = Resources.pvAPIPayEvnt0003EmpDeductionItem;
                }
                return _pvAPIPayEvnt0003EmpDeductionItem;
            }
        }

        /// <summary>
        /// Cache for PvAPIPayEvnt0003EmpAllowanceItem.
        /// </summary>
        private static string _pvAPIPayEvnt0003EmpAllowanceItem;
        public static string PvAPIPayEvnt0003EmpAllowanceItem
        {
            get
            {
                // An empty or null field forces a resource read. Otherwise the cached text is
                // returned.
                if (string.IsNullOrEmpty(_pvAPIPayEvnt0003EmpAllowanceItem))
                {
                    _pvAPIPayEvnt0003EmpAllowanceItem = Resources.pvAPIPayEvnt0003EmpAllowanceItem;
                }
                return _pvAPIPayEvnt0003EmpAllowanceItem;
            }
        }

        /// <summary>
        /// Cache for PvAPIPayEvnt0002, the base entry of the 0002 group.
        /// </summary>
        private static string _pvAPIPayEvnt0002;
        public static string PvAPIPayEvnt0002
        {
            get
            {
                if (string.IsNullOrEmpty(_pvAPIPayEvnt0002))
                {
                    // Loads pvAPIPayEvnt0002 on first use, with no dependency on any other PayEvnt
                    // property having been read.
                    _pvAPIPayEvnt0002 = Resources.pvAPIPayEvnt0002;
                }
                return _pvAPIPayEvnt0002;
            }
        }

        /// <summary>
        /// Cache for PvAPIPayEvnt0002EmpByLocation.
        /// </summary>
        private static string _pvAPIPayEvnt0002EmpByLocation;
        public static string PvAPIPayEvnt0002EmpByLocation
        {
            get
            {
                // Same lazy guard: the field is refilled from the resource only while it is null
                // or empty.
                if (string.IsNullOrEmpty(_pvAPIPayEvnt0002EmpByLocation))
                {
                    _pvAPIPayEvnt0002EmpByLocation = Resources.pvAPIPayEvnt0002EmpByLocation;
                }
                return _pvAPIPayEvnt0002EmpByLocation;
            }
        }

        /// <summary>
        /// Cache for PvAPIPayEvnt0002Emp.
        /// </summary>
        private static string _pvAPIPayEvnt0002Emp;
        public static string PvAPIPayEvnt0002Emp
        {
            get
            {
                if (string.IsNullOrEmpty(_pvAPIPayEvnt0002Emp))
                {
                    // Reads pvAPIPayEvnt0002Emp. The 0002 members are declared in a different
                    // order from the 0003 ones, but each works on its own regardless of order.
                    _pvAPIPayEvnt0002Emp = Resources.pvAPIPayEvnt0002Emp;
                }
                return _pvAPIPayEvnt0002Emp;
            }
        }

        /// <summary>
        /// Cache for PvAPIPayEvnt0002EmpEtp.
        /// </summary>
        private static string _pvAPIPayEvnt0002EmpEtp;
        public static string PvAPIPayEvnt0002EmpEtp
        {
            get
            {
                // After this check succeeds once, the resource entry pvAPIPayEvnt0002EmpEtp is
                // never consulted again in the process.
                if (string.IsNullOrEmpty(_pvAPIPayEvnt0002EmpEtp))
                {
                    _pvAPIPayEvnt0002EmpEtp = Resources.pvAPIPayEvnt0002EmpEtp;
                }
                return _pvAPIPayEvnt0002EmpEtp;
            }
        }

        /// <summary>
        /// Cache for SpAPISinglePayAdvicePDFView.
        /// </summary>
        private static string _spAPISinglePayAdvicePDFView;
        public static string SpAPISinglePayAdvicePDFView
        {
            get
            {
                if (string.IsNullOrEmpty(_spAPISinglePayAdvicePDFView))
                {
                    // Reads spAPISinglePayAdvicePDFView. It is distinct from
                    // SpAPISinglePayAdvicePDFChangedBy below, despite the shared prefix.
                    _spAPISinglePayAdvicePDFView = Resources.spAPISinglePayAdvicePDFView;
                }
                return _spAPISinglePayAdvicePDFView;
            }
        }

        /// <summary>
        /// Cache for PvAPIPayEvnt0002EmpAllowanceItem. It is declared apart from the rest of the
        /// 0002 group, which does not affect how it loads.
        /// </summary>
        private static string _pvAPIPayEvnt0002EmpAllowanceItem;
        public static string PvAPIPayEvnt0002EmpAllowanceItem
        {
            get
            {
                // A null or empty field leads to a resource read here; anything else
                // short-circuits to the return.
                if (string.IsNullOrEmpty(_pvAPIPayEvnt0002EmpAllowanceItem))
                {
                    _pvAPIPayEvnt0002EmpAllowanceItem = Resources.pvAPIPayEvnt0002EmpAllowanceItem;
                }
                return _pvAPIPayEvnt0002EmpAllowanceItem;
            }
        }

        /// <summary>
        /// Cache for SpAPISinglePayAdvicePDFChangedBy.
        /// </summary>
        private static string _spAPISinglePayAdvicePDFChangedBy;
        public static string SpAPISinglePayAdvicePDFChangedBy
        {
            get
            {
                if (string.IsNullOrEmpty(_spAPISinglePayAdvicePDFChangedBy))
                {
                    // Loads spAPISinglePayAdvicePDFChangedBy. Whatever parameters that text uses
                    // must be bound by the caller that runs it.
                    _spAPISinglePayAdvicePDFChangedBy = Resources.spAPISinglePayAdvicePDFChangedBy;
                }
                return _spAPISinglePayAdvicePDFChangedBy;
            }
        }

        /// <summary>
        /// Cache for SpAPIPayAdvicePDFIdsView.
        /// </summary>
        private static string _spAPIPayAdvicePDFIdsView;
        public static string SpAPIPayAdvicePDFIdsView
        {
            get
            {
                // The same lazy guard as every other resource-backed property in this class.
                if (string.IsNullOrEmpty(_spAPIPayAdvicePDFIdsView))
                {
                    _spAPIPayAdvicePDFIdsView = Resources.spAPIPayAdvicePDFIdsView;
                }
                return _spAPIPayAdvicePDFIdsView;
            }
        }

        /// <summary>
        /// Cache for SpAPIPayAdvicePDFDetailsAfterChangedSinceView.
        /// </summary>
        private static string _spAPIPayAdvicePDFDetailsAfterChangedSinceView;
        public static string SpAPIPayAdvicePDFDetailsAfterChangedSinceView
        {
            get
            {
                if (string.IsNullOrEmpty(_spAPIPayAdvicePDFDetailsAfterChangedSinceView))
                {
                    // The field, property and resource key all use this long name. A rename must
                    // touch all three so the build still finds the resource member.
                    _spAPIPayAdvicePDFDetailsAfterChangedSinceView = Resources.spAPIPayAdvicePDFDetailsAfterChangedSinceView;
                }
                return _spAPIPayAdvicePDFDetailsAfterChangedSinceView;
            }
        }

        /// <summary>
        /// Cache for SpAPIPayPeriodDetailsView.
        /// </summary>
        private static string _spAPIPayPeriodDetailsView;
        public static string SpAPIPayPeriodDetailsView
        {
            get
            {
                // The first access with a null or empty field pays for the resource lookup; later
                // accesses do not.
                if (string.IsNullOrEmpty(_spAPIPayPeriodDetailsView))
                {
                    _spAPIPayPeriodDetailsView = Resources.spAPIPayPeriodDetailsView;
                }
                return _spAPIPayPeriodDetailsView;
            }
        }

        /// <summary>
        /// Cache for SpAPIPayAdvicePDFView.
        /// </summary>
        private static string _spAPIPayAdvicePDFView;
        public static string SpAPIPayAdvicePDFView
        {
            get
            {
                // The field is written only inside this branch, so a non-empty value can never be
                // overwritten by a later call.
                if (string.IsNullOrEmpty(_spAPIPayAdvicePDFView))
                {
                    _spAPIPayAdvicePDFView = Resources.spAPIPayAdvicePDFView;
                }
                return _spAPIPayAdvicePDFView;
            }
        }

        /// <summary>
        /// Cache for SpAPISinglePayAdviceSummaryView.
        /// </summary>
        private static string _spAPISinglePayAdviceSummaryView;
        public static string SpAPISinglePayAdviceSummaryView
        {
            get
            {
                // It stays empty, and is re-read on each call, for as long as the resource yields
                // null or an empty string.
                if (string.IsNullOrEmpty(_spAPISinglePayAdviceSummaryView))
                {
                    _spAPISinglePayAdviceSummaryView = Resources.spAPISinglePayAdviceSummaryView;
                }
                return _spAPISinglePayAdviceSummaryView;
            }
        }

        /// <summary>
        /// Cache for SpAPISinglePayAdviceSummaryByParamsView.
        /// </summary>
        private static string _spAPISinglePayAdviceSummaryByParamsView;
        public static string SpAPISinglePayAdviceSummaryByParamsView
        {
            get
            {
                if (string.IsNullOrEmpty(_spAPISinglePayAdviceSummaryByParamsView))
                {
                    // Reads spAPISinglePayAdviceSummaryByParamsView. It is a separate entry from
                    // SpAPISinglePayAdviceSummaryView above.
                    _spAPISinglePayAdviceSummaryByParamsView = Resources.spAPISinglePayAdviceSummaryByParamsView;
                }
                return _spAPISinglePayAdviceSummaryByParamsView;
            }
        }

        public static string SpAPIEmployeeChangedViewByIds => @"
                    select     
	                    E.idEmployee, 
	                    E.cEmpCode,  
	                    E.cSurname,   
                        E.cFirstName,    
                        T.cTitle,   
                        G.cGender,   
                        MS.cMaritalStatus,   
                        E.dDateOfBirth,   
                        E.dHiredDate, 
                        E.cMiddleName 'cMiddleName',
	                    E.cPreferredName 'cPreferredName',
        		                    case E.iAboriginalTorresStrait   
			                    when 0 then 'Unknown'  
			                    when 1 then 'Both'  
			                    when 2 then 'Neither'  
			                    when 3 then 'Declined'   
			                    when 4 then 'Aboriginal'  
		                    when 5 then 'Islander'  
		                    end 'cAboriginalTorresStrait',   
	                    E.cAddress1 'cStreet',   
	                    E.cAddress2 'cSuburbCity',   
	                    PHS.cStateCode 'cState',   
	                    E.cPostCode 'cPostcode',   
	                    PHC.cCountryName 'cCountry',   
	                    E.cPostalAdd1 'cPostalStreet',   
	                    E.cPostalAdd2 'cPostalSuburbCity',   
	                    POS.cStateCode 'cPostalState',   
	                    E.cPostalPostalCode 'cPostalPostcode',   
	                    POC.cCountryName 'cPostalCountry',   
	                    E.cTelephone1,   
	                    E.cTelephone2,   
                        EA.cEmail 'cDefaultEmail',   
                        PG.cCode 'cPayrollCompany',   
                        PF.cCode 'cPayFrequency',   
                        L.cLocation,   
                        PP.cPayPoint,   
                        WC.cCode 'cWorkersCompCode',   
	                    JC.cJobClassification,   
	                    EA.bEmailPayslips 'bEmailUsedForPayslips',
	                    EA.bEmailPaymentSummaries 'bEmailUsedForPaymentSummaries',
	                    'cEmailType' = CASE WHEN EA.iEmailType = 0 THEN 'Work' ELSE 'Personal' END,
                        @UDF as cUserDefinedFields,
                        E.cReferenceNumber,
	                    SE.bOnBoarding,
	                    E.bIsAnnualisedSalary,
	                    E.dAnnualisedAnniversaryDate 
                    from _iptblEmployee E	
                    left Join _iptblTitle T ON E.iTitleID = T.idTitle  
                    left Join _iptblGender G ON E.iGenderID = G.idGender   
                    left Join _iptblMaritalStatus MS ON E.iMaritalStatusID = MS.idMaritalStatus 
                    left join _iptblPayerGroups PG on E.iPayerGroupID = PG.idPayer 
                    left Join _btblState PHS ON E.iStateID = PHS.idState   
                    left Join _btblState POS ON E.iPostalStateID = POS.idState    
                    left Join _rtblCountry PHC ON E.iCountryID = PHC.idCountry    
                    left Join _rtblCountry POC ON E.iPostalCountryID = POC.idCountry    
                    left join _iptblLocations L ON E.iLocationID = L.idLocation   
                    left join _iptblEmploymentTypes ET ON E.iEmploymentTypeID = ET.idEmploymentType   
                    left join _iptblPayPoints PP ON E.iPayPointID = PP.idPayPoint   
                    left join _iptblEmployeeEmail EA ON E.idEmployee = EA.iEmployeeID and E.iDefaultEmail = EA.idEmail   
                    left join _iptblCostAccounts CA ON CA.idCostAccount = E.iDefaultCostAccount   
                    left join _iptblTerminationReason TR on TR.idTerminationReason = E.iTerminationReasonID   
                    left join _iptblPayFrequencies PF ON E.iPayFrequencyID = PF.idPayFrequency   
                    left join _iptblContractHours CH on CH.idContractHours = E.iContractHoursID    
                    left join _iptblPayMethod PM ON PM.idPayMethod = E.iPayMethodID   
                    left join _iptblWorkmansComp WC on WC.idWorkmansComp = E.iWorkmansCompID 
                    left join _iptblJobClassification JC on JC.idJobClassification = E.iJobClassificationID    
                    left join _iptblStagedEmployee SE on (SE.cReferenceNumber = E.cReferenceNumber and SE.cReferenceNumber is not NULL 
							                    and SE.cReferenceNumber <> '' and SE.iSource = 5 and SE.dImplementTimeStamp is not NULL)
                    where E.idEmployee in @pIds
                    order by idEmployee";
        /// <summary>
        /// Each object is created only when its IF NOT EXISTS check against sys.objects,
        /// sys.indexes or sys.triggers finds it missing, so a second run leaves existing objects in
        /// place. _iptblEmployeesChanged holds one row per employee, with iEmployeeID as the
        /// clustered primary key, and records the time of that employee's latest tracked change.
        /// The nonclustered index on dDateChanged then iEmployeeID supports reads by change time.
        /// </summary>
        public static string SpEmployeeChangeSince => @"IF NOT EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[_iptblEmployeesChanged]') AND type in (N'U'))
                BEGIN
	                CREATE TABLE [dbo].[_iptblEmployeesChanged](
		                [iEmployeeID] [int] NOT NULL,
		                [dDateChanged] [datetime] NOT NULL,
	                CONSTRAINT [PK__iptblEmployeesChanged] PRIMARY KEY CLUSTERED 
	                (
		                [iEmployeeID] ASC
	                )
	                ) ON [PRIMARY]
                END

                IF NOT EXISTS (SELECT * FROM sys.indexes WHERE object_id = OBJECT_ID(N'[dbo].[_iptblEmployeesChanged]') AND name = N'_iptblEmployeesChanged_DateChanged')
                CREATE NONCLUSTERED INDEX [_iptblEmployeesChanged_DateChanged] ON [dbo].[_iptblEmployeesChanged]
                (
	                [dDateChanged] ASC,
	                [iEmployeeID] ASC
                )WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, SORT_IN_TEMPDB = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]

                IF NOT EXISTS (SELECT * FROM sys.triggers WHERE object_id = OBJECT_ID(N'[dbo].[trEmpChanges__iptblEmployee]'))
                EXEC dbo.sp_executesql @statement = N'
	                create trigger [dbo].[trEmpChanges__iptblEmployee] on [dbo].[_iptblEmployee] for insert, update as
	                if exists 
	                (
		                select i.idEmployee 
		                from inserted i 
		                left join deleted d on d.idEmployee = i.idEmployee
		                where (i.idEmployee in (select iEmployeeID from _iptblEmployeesChanged))
		                and (i.iPayerGroupID <> isnull(d.iPayerGroupID,0) or
			                i.cEmpCode <> isnull(d.cEmpCode,'''') or
			                i.dHiredDate <> isnull(d.dHiredDate,0) or
			                i.dTerminationDate <> isnull(d.dTerminationDate,0) or
                            i.bTerminated <> isnull(d.bTerminated,0) or
                            i.cTaxScaleCode <> isnull(d.cTaxScaleCode,'''') or
			                i.iEmploymentTypeID <> isnull(d.iEmploymentTypeID,0) or
			                i.iJobClassificationID <> isnull(d.iJobClassificationID,0) or
			                i.iDefaultCostAccount <> isnull(d.iDefaultCostAccount,0) or
			                i.iLocationID <> isnull(d.iLocationID,0) or
			                i.iPayPointID <> isnull(d.iPayPointID,0) or
			                i.iPayClassID <> isnull(d.iPayClassID,0) or
			                i.bAusResident <> isnull(d.bAusResident,0) or
			                i.bWorkingHolidayMaker <> isnull(d.bWorkingHolidayMaker,0) or
			                i.iHecsSfssDebt <> isnull(d.iHecsSfssDebt,0) or
			                i.iNumberChildren <> isnull(d.iNumberChildren,0) or
			                i.fNormalHours <> isnull(d.fNormalHours,0) or
			                i.fYearlySalary <> isnull(d.fYearlySalary,0) or
			                i.fNormalRate <> isnull(d.fNormalRate,0) or
			                i.cTFN <> isnull(d.cTFN,'''')  or
			                i.bNZSpecifySLRate <> isnull(d.bNZSpecifySLRate,0) or
			                i.bNZStudentLoan <> isnull(d.bNZStudentLoan,0) or
			                i.bNZStudentLoanCIR <> isnull(d.bNZStudentLoanCIR,0) or
			                i.bNZStudentLoanBOR <> isnull(d.bNZStudentLoanBOR,0) or
			                i.fNZStudentLoanTaxRate <> isnull(d.fNZStudentLoanTaxRate,0) or
			                i.fNZStudentLoanCIRTaxRate <> isnull(d.fNZStudentLoanCIRTaxRate,0) or
			                i.fNZStudentLoanBORTaxRate <> isnull(d.fNZStudentLoanBORTaxRate,0) or
			                i.iNZStudentLoanBORType <> isnull(d.iNZStudentLoanBORType,0))
	                )
                    begin
	                    update _iptblEmployeesChanged 
	                        set dDateChanged = getdate() 
	                        from _iptblEmployeesChanged EC
	                        join inserted i on i.idEmployee = EC.iEmployeeID
	                        left join deleted d on d.idEmployee = i.idEmployee
	                        where (i.iPayerGroupID <> isnull(d.iPayerGroupID,0) or
			                    i.cEmpCode <> isnull(d.cEmpCode,'''') or
			                    i.dHiredDate <> isnull(d.dHiredDate,0) or
			                    i.dTerminationDate <> isnull(d.dTerminationDate,0) or
                                i.bTerminated <> isnull(d.bTerminated,0) or
                                i.cTaxScaleCode <> isnull(d.cTaxScaleCode,'''') or
			                    i.iEmploymentTypeID <> isnull(d.iEmploymentTypeID,0) or
			                    i.iJobClassificationID <> isnull(d.iJobClassificationID,0) or
			                    i.iDefaultCostAccount <> isnull(d.iDefaultCostAccount,0) or
			                    i.iLocationID <> isnull(d.iLocationID,0) or
			                    i.iPayPointID <> isnull(d.iPayPointID,0) or
			                    i.iPayClassID <> isnull(d.iPayClassID,0) or
			                    i.bAusResident <> isnull(d.bAusResident,0) or
			                    i.bWorkingHolidayMaker <> isnull(d.bWorkingHolidayMaker,0) or
			                    i.iHecsSfssDebt <> isnull(d.iHecsSfssDebt,0) or
			                    i.iNumberChildren <> isnull(d.iNumberChildren,0) or
			                    i.fNormalHours <> isnull(d.fNormalHours,0) or
			                    i.fYearlySalary <> isnull(d.fYearlySalary,0) or
			                    i.fNormalRate <> isnull(d.fNormalRate,0) or
			                    i.cTFN <> isnull(d.cTFN,'''') or
			                    i.bNZSpecifySLRate <> isnull(d.bNZSpecifySLRate,0) or
			                    i.bNZStudentLoan <> isnull(d.bNZStudentLoan,0) or
			                    i.bNZStudentLoanCIR <> isnull(d.bNZStudentLoanCIR,0) or
			                    i.bNZStudentLoanBOR <> isnull(d.bNZStudentLoanBOR,0) or
			                    i.fNZStudentLoanTaxRate <> isnull(d.fNZStudentLoanTaxRate,0) or
			                    i.fNZStudentLoanCIRTaxRate <> isnull(d.fNZStudentLoanCIRTaxRate,0) or
			                    i.fNZStudentLoanBORTaxRate <> isnull(d.fNZStudentLoanBORTaxRate,0) or
			                    i.iNZStudentLoanBORType <> isnull(d.iNZStudentLoanBORType,0));
	                end
	                if exists
	                (
		                select * 
		                from inserted i 
		                left join deleted d on d.idEmployee = i.idEmployee
		                where (i.idEmployee not in (select iEmployeeID from _iptblEmployeesChanged))
		                and (i.iPayerGroupID <> isnull(d.iPayerGroupID,0) or
			                i.cEmpCode <> isnull(d.cEmpCode,'''') or
			                i.dHiredDate <> isnull(d.dHiredDate,0) or
			                i.dTerminationDate <> isnull(d.dTerminationDate,0) or
                            i.bTerminated <> isnull(d.bTerminated,0) or
                            i.cTaxScaleCode <> isnull(d.cTaxScaleCode,'''') or
			                i.iEmploymentTypeID <> isnull(d.iEmploymentTypeID,0) or
			                i.iJobClassificationID <> isnull(d.iJobClassificationID,0) or
			                i.iDefaultCostAccount <> isnull(d.iDefaultCostAccount,0) or
			                i.iLocationID <> isnull(d.iLocationID,0) or
			                i.iPayPointID <> isnull(d.iPayPointID,0) or
			                i.iPayClassID <> isnull(d.iPayClassID,0) or
			                i.bAusResident <> isnull(d.bAusResident,0) or
			                i.bWorkingHolidayMaker <> isnull(d.bWorkingHolidayMaker,0) or
			                i.iHecsSfssDebt <> isnull(d.iHecsSfssDebt,0) or
			                i.iNumberChildren <> isnull(d.iNumberChildren,0) or
			                i.fNormalHours <> isnull(d.fNormalHours,0) or
			                i.fYearlySalary <> isnull(d.fYearlySalary,0) or
			                i.fNormalRate <> isnull(d.fNormalRate,0) or
			                i.cTFN <> isnull(d.cTFN,'''') or
			                i.bNZSpecifySLRate <> isnull(d.bNZSpecifySLRate,0) or
			                i.bNZStudentLoan <> isnull(d.bNZStudentLoan,0) or
			                i.bNZStudentLoanCIR <> isnull(d.bNZStudentLoanCIR,0) or
			                i.bNZStudentLoanBOR <> isnull(d.bNZStudentLoanBOR,0) or
			                i.fNZStudentLoanTaxRate <> isnull(d.fNZStudentLoanTaxRate,0) or
			                i.fNZStudentLoanCIRTaxRate <> isnull(d.fNZStudentLoanCIRTaxRate,0) or
			                i.fNZStudentLoanBORTaxRate <> isnull(d.fNZStudentLoanBORTaxRate,0) or
			                i.iNZStudentLoanBORType <> isnull(d.iNZStudentLoanBORType,0))
	                )
	                begin
	                    insert into _iptblEmployeesChanged (iEmployeeID, dDateChanged) 
	                    select i.idEmployee, getdate()
	                    from inserted i
	                    left join deleted d on d.idEmployee = i.idEmployee
	                    where i.idEmployee not in (select iEmployeeID from _iptblEmployeesChanged)
	                    and (i.iPayerGroupID <> isnull(d.iPayerGroupID,0) or
			                i.cEmpCode <> isnull(d.cEmpCode,'''') or
			                i.dHiredDate <> isnull(d.dHiredDate,0) or
			                i.dTerminationDate <> isnull(d.dTerminationDate,0) or
                            i.bTerminated <> isnull(d.bTerminated,0) or
                            i.cTaxScaleCode <> isnull(d.cTaxScaleCode,'''') or
			                i.iEmploymentTypeID <> isnull(d.iEmploymentTypeID,0) or
			                i.iJobClassificationID <> isnull(d.iJobClassificationID,0) or
			                i.iDefaultCostAccount <> isnull(d.iDefaultCostAccount,0) or
			                i.iLocationID <> isnull(d.iLocationID,0) or
			                i.iPayPointID <> isnull(d.iPayPointID,0) or
			                i.iPayClassID <> isnull(d.iPayClassID,0) or
			                i.bAusResident <> isnull(d.bAusResident,0) or
			                i.bWorkingHolidayMaker <> isnull(d.bWorkingHolidayMaker,0) or
			                i.iHecsSfssDebt <> isnull(d.iHecsSfssDebt,0) or
			                i.iNumberChildren <> isnull(d.iNumberChildren,0) or
			                i.fNormalHours <> isnull(d.fNormalHours,0) or
			                i.fYearlySalary <> isnull(d.fYearlySalary,0) or
			                i.fNormalRate <> isnull(d.fNormalRate,0) or
			                i.cTFN <> isnull(d.cTFN,'''') or
			                i.bNZSpecifySLRate <> isnull(d.bNZSpecifySLRate,0) or
			                i.bNZStudentLoan <> isnull(d.bNZStudentLoan,0) or
			                i.bNZStudentLoanCIR <> isnull(d.bNZStudentLoanCIR,0) or
			                i.bNZStudentLoanBOR <> isnull(d.bNZStudentLoanBOR,0) or
			                i.fNZStudentLoanTaxRate <> isnull(d.fNZStudentLoanTaxRate,0) or
			                i.fNZStudentLoanCIRTaxRate <> isnull(d.fNZStudentLoanCIRTaxRate,0) or
			                i.fNZStudentLoanBORTaxRate <> isnull(d.fNZStudentLoanBORTaxRate,0) or
			                i.iNZStudentLoanBORType <> isnull(d.iNZStudentLoanBORType,0));
	                end
	                '
                    ALTER TABLE [dbo].[_iptblEmployee] ENABLE TRIGGER [trEmpChanges__iptblEmployee]                       

                IF NOT EXISTS (SELECT * FROM sys.triggers WHERE object_id = OBJECT_ID(N'[dbo].[trEmpChanges__iptblEmployeeSuperFunds]'))                        
                EXEC dbo.sp_executesql @statement = N'
	                create trigger [dbo].[trEmpChanges__iptblEmployeeSuperFunds] on [dbo].[_iptblEmployeeSuperFunds] for insert, update, delete as
	                if exists 
	                (
		                select * 
		                from inserted i 
		                full outer join deleted d on d.idEmployeeSuperFund = i.idEmployeeSuperFund
		                where (i.iEmployeeID in (select iEmployeeID from _iptblEmployeesChanged))
		                and (isnull(i.iFundID,0) <> isnull(d.iFundID,0) or
			                isnull(i.cMembershipNumber,'''') <> isnull(d.cMembershipNumber,'''') or
			                isnull(i.dDateJoined,0) <> isnull(d.dDateJoined,0))
	                )
	                begin
		                update _iptblEmployeesChanged 
			                set dDateChanged = getdate() 
		                where iEmployeeID in 
			                (select distinct case when i.iEmployeeID is null then d.iEmployeeID else i.iEmployeeID end
				                from inserted i 
				                full outer join deleted d on d.idEmployeeSuperFund = i.idEmployeeSuperFund
				                where (isnull(i.iFundID,0) <> isnull(d.iFundID,0) or
					                isnull(i.cMembershipNumber,'''') <> isnull(d.cMembershipNumber,'''') or
					                isnull(i.dDateJoined,0) <> isnull(d.dDateJoined,0)));
	                end							
	                if exists 
	                (
		                select *
		                from inserted i
		                full outer join deleted d on d.idEmployeeSuperFund = i.idEmployeeSuperFund
		                where (isnull(i.iEmployeeID,0) not in (select iEmployeeID from _iptblEmployeesChanged))
			                and (isnull(d.iEmployeeID,0) not in (select iEmployeeID from _iptblEmployeesChanged))
			                and (isnull(i.iFundID,0) <> isnull(d.iFundID,0) or
				                isnull(i.cMembershipNumber,'''') <> isnull(d.cMembershipNumber,'''') or
				                isnull(i.dDateJoined,0) <> isnull(d.dDateJoined,0))
	                )
	                begin
	                    insert into _iptblEmployeesChanged (iEmployeeID, dDateChanged) 
	                    select distinct case when i.iEmployeeID is null then d.iEmployeeID else i.iEmployeeID end, getdate()
	                        from inserted i
	                        full outer join deleted d on d.idEmployeeSuperFund = i.idEmployeeSuperFund
	                        where (isnull(i.iEmployeeID,0) not in (select iEmployeeID from _iptblEmployeesChanged))
	                        and (isnull(d.iEmployeeID,0) not in (select iEmployeeID from _iptblEmployeesChanged))
	                        and (isnull(i.iFundID,0) <> isnull(d.iFundID,0) or
			                    isnull(i.cMembershipNumber,'''') <> isnull(d.cMembershipNumber,'''') or
			                    isnull(i.dDateJoined,0) <> isnull(d.dDateJoined,0))
	                end
	                ' 
	                ALTER TABLE [dbo].[_iptblEmployeeSuperFunds] ENABLE TRIGGER [trEmpChanges__iptblEmployeeSuperFunds]                        

                IF NOT EXISTS (SELECT * FROM sys.triggers WHERE object_id = OBJECT_ID(N'[dbo].[trEmpChanges__iptblEmployeeLeave]'))                        
                EXEC dbo.sp_executesql @statement = N'
	                create trigger [dbo].[trEmpChanges__iptblEmployeeLeave] on [dbo].[_iptblEmployeeLeave] for insert, delete as
	                if exists
	                (
		                select iEmployeeID from inserted i where i.iEmployeeID in (select iEmployeeID from _iptblEmployeesChanged)
		                union
		                select iEmployeeID from deleted d where d.iEmployeeID  in (select iEmployeeID from _iptblEmployeesChanged)
	                )
	                begin
		                update _iptblEmployeesChanged set dDateChanged = getdate() 
		                where iEmployeeID in (select iEmployeeID from inserted union select iEmployeeID from deleted);
	                end

	                if exists
	                (
		                select iEmployeeID from inserted i where i.iEmployeeID not in (select iEmployeeID from _iptblEmployeesChanged)
		                union
		                select iEmployeeID from deleted d where d.iEmployeeID not in (select iEmployeeID from _iptblEmployeesChanged)
	                )
	                begin
		                insert into _iptblEmployeesChanged (iEmployeeID, dDateChanged) 
		                select i.iEmployeeID, getdate() from inserted i where i.iEmployeeID not in (select iEmployeeID from _iptblEmployeesChanged)
		                union
		                select d.iEmployeeID, getdate() from deleted d where d.iEmployeeID not in (select iEmployeeID from _iptblEmployeesChanged);
	                end
	                ' 
	                ALTER TABLE [dbo].[_iptblEmployeeLeave] ENABLE TRIGGER [trEmpChanges__iptblEmployeeLeave]                        

                IF NOT EXISTS (SELECT * FROM sys.triggers WHERE object_id = OBJECT_ID(N'[dbo].[trEmpChanges__iptblPayClasses]'))
                EXEC dbo.sp_executesql @statement = N'	                
                    create trigger [dbo].[trEmpChanges__iptblPayClasses] on [dbo].[_iptblPayClasses] for insert, update, delete as
                    set nocount on 
                    if exists
                    (
                        select iEmployeeID
                            from _iptblEmployeesChanged 
                            where iEmployeeID in (select idEmployee from _iptblEmployee where iPayClassID in (select idPayClass from inserted union select idPayClass from deleted))
                    )
                    begin
                        update _iptblEmployeesChanged 
                            set dDateChanged = getdate() 
                            where iEmployeeID in (select idEmployee from _iptblEmployee where iPayClassID in (select idPayClass from inserted union select idPayClass from deleted))
                    end 

                    if exists
                    (
                        select idEmployee
                            from _iptblEmployee E
                            where (E.idEmployee not in (select iEmployeeID from _iptblEmployeesChanged))
                            and (E.idEmployee in (select idEmployee from _iptblEmployee where iPayClassID in (select idPayClass from inserted union select idPayClass from deleted)))
                    )
                    begin
                        insert into _iptblEmployeesChanged (iEmployeeID, dDateChanged) 
                        select distinct idEmployee, getdate() 
                            from _iptblEmployee e
                            where (E.idEmployee not in (select iEmployeeID from _iptblEmployeesChanged))
                            and (E.idEmployee in (select idEmployee from _iptblEmployee where iPayClassID in (select idPayClass from inserted union select idPayClass from deleted)))
                    end
                    '  
	                ALTER TABLE [dbo].[_iptblPayClasses] ENABLE TRIGGER trEmpChanges__iptblPayClasses                        
                ";

        /// <summary>
        /// Cache for SpAPIEmployeeChangedView, which is resource-backed. It is separate from the
        /// inline SpAPIEmployeeChangedViewByIds query above.
        /// </summary>
        private static string _spAPIEmployeeChangedView;
        public static string SpAPIEmployeeChangedView
        {
            get
            {
                // Same lazy guard as the earlier resource properties: the resource is read while
                // the field is null or empty.
                if (string.IsNullOrEmpty(_spAPIEmployeeChangedView))
                {
                    _spAPIEmployeeChangedView = Resources.spAPIEmployeeChangedView;
                }
                return _spAPIEmployeeChangedView;
            }
        }

        /// <summary>
        /// Cache for PvAPIEmployeeTransactionSummary.
        /// </summary>
        private static string _pvAPIEmployeeTransactionSummary;
        public static string PvAPIEmployeeTransactionSummary
        {
            get
            {
                if (string.IsNullOrEmpty(_pvAPIEmployeeTransactionSummary))
                {
                    // Reads pvAPIEmployeeTransactionSummary once and keeps it; later changes to
                    // the entry are not picked up by this process.
                    _pvAPIEmployeeTransactionSummary = Resources.pvAPIEmployeeTransactionSummary;
                }
                return _pvAPIEmployeeTransactionSummary;
            }
        }

        /// <summary>
        /// Cache for PvAPILeaveBalanceExportView. The Integ and ByFrequency variants below have
        /// their own fields and load separately.
        /// </summary>
        private static string _pvAPILeaveBalanceExportView;
        public static string PvAPILeaveBalanceExportView
        {
            get
            {
                // A null or empty field sends this call to the resource; otherwise the cached text
                // is returned.
                if (string.IsNullOrEmpty(_pvAPILeaveBalanceExportView))
                {
                    _pvAPILeaveBalanceExportView = Resources.pvAPILeaveBalanceExportView;
                }
                return _pvAPILeaveBalanceExportView;
            }
        }

        /// <summary>
        /// Cache for SpAPIPayAdviceSummaryIdsView.
        /// </summary>
        private static string _spAPIPayAdviceSummaryIdsView;
        public static string SpAPIPayAdviceSummaryIdsView
        {
            get
            {
                if (string.IsNullOrEmpty(_spAPIPayAdviceSummaryIdsView))
                {
                    // Loads spAPIPayAdviceSummaryIdsView. It is not the AfterChangedSince entry
                    // that follows.
                    _spAPIPayAdviceSummaryIdsView = Resources.spAPIPayAdviceSummaryIdsView;
                }
                return _spAPIPayAdviceSummaryIdsView;
            }
        }

        /// <summary>
        /// Cache for SpAPIPayAdviceSummaryIdsAfterChangedSinceView.
        /// </summary>
        private static string _spAPIPayAdviceSummaryIdsAfterChangedSinceView;
        public static string SpAPIPayAdviceSummaryIdsAfterChangedSinceView
        {
            get
            {
                // Behaves like the other getters: one resource read per process once the text is
                // non-empty.
                if (string.IsNullOrEmpty(_spAPIPayAdviceSummaryIdsAfterChangedSinceView))
                {
                    _spAPIPayAdviceSummaryIdsAfterChangedSinceView = Resources.spAPIPayAdviceSummaryIdsAfterChangedSinceView;
                }
                return _spAPIPayAdviceSummaryIdsAfterChangedSinceView;
            }
        }

        /// <summary>
        /// Cache for SpAPIEmployeeLeaveBalancesChangedSinceView.
        /// </summary>
        private static string _spAPIEmployeeLeaveBalancesChangedSinceView;
        public static string SpAPIEmployeeLeaveBalancesChangedSinceView
        {
            get
            {
                if (string.IsNullOrEmpty(_spAPIEmployeeLeaveBalancesChangedSinceView))
                {
                    // The stored string is whatever the resource returns. No placeholders are
                    // substituted here before it is handed to callers.
                    _spAPIEmployeeLeaveBalancesChangedSinceView = Resources.spAPIEmployeeLeaveBalancesChangedSinceView;
                }
                return _spAPIEmployeeLeaveBalancesChangedSinceView;
            }
        }

        /// <summary>
        /// Cache for SpAPIEmployeesMatchingPayFrequencyView.
        /// </summary>
        private static string _spAPIEmployeesMatchingPayFrequencyView;
        public static string SpAPIEmployeesMatchingPayFrequencyView
        {
            get
            {
                // An empty resource value keeps this branch taken, so the lookup repeats on each
                // access until text appears.
                if (string.IsNullOrEmpty(_spAPIEmployeesMatchingPayFrequencyView))
                {
                    _spAPIEmployeesMatchingPayFrequencyView = Resources.spAPIEmployeesMatchingPayFrequencyView;
                }
                return _spAPIEmployeesMatchingPayFrequencyView;
            }
        }

        /// <summary>
        /// Cache for PvAPILeaveBalanceExportIntegView.
        /// </summary>
        private static string _pvAPILeaveBalanceExportIntegView;
        public static string PvAPILeaveBalanceExportIntegView
        {
            get
            {
                if (string.IsNullOrEmpty(_pvAPILeaveBalanceExportIntegView))
                {
                    // Reads pvAPILeaveBalanceExportIntegView on first use, independently of
                    // PvAPILeaveBalanceExportView.
                    _pvAPILeaveBalanceExportIntegView = Resources.pvAPILeaveBalanceExportIntegView;
                }
                return _pvAPILeaveBalanceExportIntegView;
            }
        }

        /// <summary>
        /// Cache for PvAPIPayEvnt0004, the base entry of the 0004 group. The Emp and item
        /// properties that follow have their own caches.
        /// </summary>
        private static string _pvAPIPayEvnt0004;
        public static string PvAPIPayEvnt0004
        {
            get
            {
                if (string.IsNullOrEmpty(_pvAPIPayEvnt0004))
                {
                    // Loading this base entry does not load any 0004 sub-entry; each fills only
                    // when its own getter runs.
                    _pvAPIPayEvnt0004 = Resources.pvAPIPayEvnt0004;
                }
                return _pvAPIPayEvnt0004;
            }
        }
        /// <summary>
        /// Cache for PvAPIPayEvnt0004Emp.
        /// </summary>
        private static string _pvAPIPayEvnt0004Emp;
        public static string PvAPIPayEvnt0004Emp
        {
            get
            {
                // Same null-or-empty guard, so the first access with content fixes the value for
                // the process.
                if (string.IsNullOrEmpty(_pvAPIPayEvnt0004Emp))
                {
                    _pvAPIPayEvnt0004Emp = Resources.pvAPIPayEvnt0004Emp;
                }
                return _pvAPIPayEvnt0004Emp;
            }
        }

        /// <summary>
        /// Cache for PvAPIPayEvnt0004EmpDeductionItem.
        /// </summary>
        private static string _pvAPIPayEvnt0004EmpDeductionItem;
        public static string PvAPIPayEvnt0004EmpDeductionItem
        {
            get
            {
                if (string.IsNullOrEmpty(_pvAPIPayEvnt0004EmpDeductionItem))
                {
                    // Reads pvAPIPayEvnt0004EmpDeductionItem, the 0004 counterpart of the 0002 and
                    // 0003 deduction entries.
                    _pvAPIPayEvnt0004EmpDeductionItem = Resources.pvAPIPayEvnt0004EmpDeductionItem;
                }
                return _pvAPIPayEvnt0004EmpDeductionItem;
            }
        }

        /// <summary>
        /// Cache for PvAPIPayEvnt0004EmpRfb. This suffix has no 0002 or 0003 counterpart in this
        /// class.
        /// </summary>
        private static string _pvAPIPayEvnt0004EmpRfb;
        public static string PvAPIPayEvnt0004EmpRfb
        {
            get
            {
                // Resource-backed with the same lazy check; a null resource value makes the getter
                // return null.
                if (string.IsNullOrEmpty(_pvAPIPayEvnt0004EmpRfb))
                {
                    _pvAPIPayEvnt0004EmpRfb = Resources.pvAPIPayEvnt0004EmpRfb;
                }
                return _pvAPIPayEvnt0004EmpRfb;
            }
        }

        /// <summary>
        /// Cache for PvAPIPayEvnt0004EmpSuperEntitlementYtd.
        /// </summary>
        private static string _pvAPIPayEvnt0004EmpSuperEntitlementYtd;
        public static string PvAPIPayEvnt0004EmpSuperEntitlementYtd
        {
            get
            {
                if (string.IsNullOrEmpty(_pvAPIPayEvnt0004EmpSuperEntitlementYtd))
                {
                    // Reads pvAPIPayEvnt0004EmpSuperEntitlementYtd the first time the field is
                    // null or empty.
                    _pvAPIPayEvnt0004EmpSuperEntitlementYtd = Resources.pvAPIPayEvnt0004EmpSuperEntitlementYtd;
                }
                return _pvAPIPayEvnt0004EmpSuperEntitlementYtd;
            }
        }

        /// <summary>
        /// Cache for PvAPIPayEvnt0004EmpIncomeStream.
        /// </summary>
        private static string _pvAPIPayEvnt0004EmpIncomeStream;
        public static string PvAPIPayEvnt0004EmpIncomeStream
        {
            get
            {
                // After a non-empty value is stored, this condition stays false for the rest of
                // the process.
                if (string.IsNullOrEmpty(_pvAPIPayEvnt0004EmpIncomeStream))
                {
                    _pvAPIPayEvnt0004EmpIncomeStream = Resources.pvAPIPayEvnt0004EmpIncomeStream;
                }
                return _pvAPIPayEvnt0004EmpIncomeStream;
            }
        }

        /// <summary>
        /// Cache for PvAPIPayEvnt0004EmpAllowanceItem.
        /// </summary>
        private static string _pvAPIPayEvnt0004EmpAllowanceItem;
        public static string PvAPIPayEvnt0004EmpAllowanceItem
        {
            get
            {
                if (string.IsNullOrEmpty(_pvAPIPayEvnt0004EmpAllowanceItem))
                {
                    // Loads pvAPIPayEvnt0004EmpAllowanceItem. Concurrent first callers may each
                    // read it, and the later write wins.
                    _pvAPIPayEvnt0004EmpAllowanceItem = Resources.pvAPIPayEvnt0004EmpAllowanceItem;
                }
                return _pvAPIPayEvnt0004EmpAllowanceItem;
            }
        }

        /// <summary>
        /// Cache for PvAPIPayEvnt0004EmpEtp.
        /// </summary>
        private static string _pvAPIPayEvnt0004EmpEtp;
        public static string PvAPIPayEvnt0004EmpEtp
        {
            get
            {
                // Same guard as the 0002 and 0003 Etp getters, which read separate entries.
                if (string.IsNullOrEmpty(_pvAPIPayEvnt0004EmpEtp))
                {
                    _pvAPIPayEvnt0004EmpEtp = Resources.pvAPIPayEvnt0004EmpEtp;
                }
                return _pvAPIPayEvnt0004EmpEtp;
            }
        }

        /// <summary>
        /// Cache for PvAPIPayEvnt0004EmpLumpSumPayment.
        /// </summary>
        private static string _pvAPIPayEvnt0004EmpLumpSumPayment;
        public static string PvAPIPayEvnt0004EmpLumpSumPayment
        {
            get
            {
                if (string.IsNullOrEmpty(_pvAPIPayEvnt0004EmpLumpSumPayment))
                {
                    // Reads pvAPIPayEvnt0004EmpLumpSumPayment. Renaming that entry breaks the
                    // build here.
                    _pvAPIPayEvnt0004EmpLumpSumPayment = Resources.pvAPIPayEvnt0004EmpLumpSumPayment;
                }
                return _pvAPIPayEvnt0004EmpLumpSumPayment;
            }
        }

        /// <summary>
        /// Cache for PvAPIPayEvnt0004EmpPaidLeave.
        /// </summary>
        private static string _pvAPIPayEvnt0004EmpPaidLeave;
        public static string PvAPIPayEvnt0004EmpPaidLeave
        {
            get
            {
                // A null or empty cache forces the resource read; otherwise the stored text is
                // returned directly.
                if (string.IsNullOrEmpty(_pvAPIPayEvnt0004EmpPaidLeave))
                {
                    _pvAPIPayEvnt0004EmpPaidLeave = Resources.pvAPIPayEvnt0004EmpPaidLeave;
                }
                return _pvAPIPayEvnt0004EmpPaidLeave;
            }
        }

        /// <summary>
        /// Cache for PvAPIPayEvnt0004EmpSalarySacrifice.
        /// </summary>
        private static string _pvAPIPayEvnt0004EmpSalarySacrifice;
        public static string PvAPIPayEvnt0004EmpSalarySacrifice
        {
            get
            {
                if (string.IsNullOrEmpty(_pvAPIPayEvnt0004EmpSalarySacrifice))
                {
                    // Loads pvAPIPayEvnt0004EmpSalarySacrifice once, on the first access that
                    // finds the field empty.
                    _pvAPIPayEvnt0004EmpSalarySacrifice = Resources.pvAPIPayEvnt0004EmpSalarySacrifice;
                }
                return _pvAPIPayEvnt0004EmpSalarySacrifice;
            }
        }

        /// <summary>
        /// Cache for PvAPIPayEvnt0004EmpByLocation.
        /// </summary>
        private static string _pvAPIPayEvnt0004EmpByLocation;
        public static string PvAPIPayEvnt0004EmpByLocation
        {
            get
            {
                // The same lazy guard as the 0002 and 0003 ByLocation getters, each bound to its
                // own resource entry.
                if (string.IsNullOrEmpty(_pvAPIPayEvnt0004EmpByLocation))
                {
                    _pvAPIPayEvnt0004EmpByLocation = Resources.pvAPIPayEvnt0004EmpByLocation;
                }
                return _pvAPIPayEvnt0004EmpByLocation;
            }
        }

        /// <summary>
        /// Unlike the other fields, this one keeps an uppercase letter after the underscore. Its
        /// resource key, PvAPILeaveBalanceExportByFrequencyView, is also uppercase, so the two must
        /// keep that casing to match.
        /// </summary>
        private static string _PvAPILeaveBalanceExportByFrequencyView;
        public static string PvAPILeaveBalanceExportByFrequencyView
        {
            get
            {
                if (string.IsNullOrEmpty(_PvAPILeaveBalanceExportByFrequencyView))
                {
                    // Reads the uppercase-keyed resource entry. A lowercase key would be a
                    // different member and would not compile against this line.
                    _PvAPILeaveBalanceExportByFrequencyView = Resources.PvAPILeaveBalanceExportByFrequencyView;
                }
                return _PvAPILeaveBalanceExportByFrequencyView;
            }
        }

        /// <summary>
        /// Cache for SpAPIAddDedsView. It is separate from PvAPIEmployeeAddDedView above.
        /// </summary>
        private static string _spAPIAddDedsView;
        public static string SpAPIAddDedsView
        {
            get
            {
                // A null or empty field triggers the read of spAPIAddDedsView; a filled field is
                // returned unchanged.
                if (string.IsNullOrEmpty(_spAPIAddDedsView))
                {
                    _spAPIAddDedsView = Resources.spAPIAddDedsView;
                }
                return _spAPIAddDedsView;
            }
        }

        /// <summary>
        /// Cache for PvAPILeaveReasonsLiveExtended.
        /// </summary>
        private static string _pvAPILeaveReasonsLiveExtended;
        public static string PvAPILeaveReasonsLiveExtended
        {
            get
            {
                if (string.IsNullOrEmpty(_pvAPILeaveReasonsLiveExtended))
                {
                    // Loads pvAPILeaveReasonsLiveExtended on first use and keeps it for later
                    // calls.
                    _pvAPILeaveReasonsLiveExtended = Resources.pvAPILeaveReasonsLiveExtended;
                }
                return _pvAPILeaveReasonsLiveExtended;
            }
        }

        /// <summary>
        /// Cache for SpAPIPayClassesView, the last resource-backed property, following the same
        /// lazy pattern as the rest.
        /// </summary>
        private static string _spAPIPayClassesView;
        public static string SpAPIPayClassesView
        {
            get
            {
                if (string.IsNullOrEmpty(_spAPIPayClassesView))
                {
                    // Reads spAPIPayClassesView. An empty value leaves the field eligible for
                    // another read on the next access.
                    _spAPIPayClassesView = Resources.spAPIPayClassesView;
                }
                return _spAPIPayClassesView;
            }
        }
    }
}
