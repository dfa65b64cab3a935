namespace DorriRex.Properties {
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0")]
    [System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class Resources {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal Resources() {
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("DorriRex.Properties.Resources", typeof(Resources).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }
        
        internal static string pvAPIEmployeeAddDedView {
            get {
                return ResourceManager.GetString("pvAPIEmployeeAddDedView", resourceCulture);
            }
        }
        
        internal static string pvAPIEmployeeAddRateView {
            get {
                return ResourceManager.GetString("pvAPIEmployeeAddRateView", resourceCulture);
            }
        }
        
        internal static string pvAPIEmployeeBankView {
            get {
                return ResourceManager.GetString("pvAPIEmployeeBankView", resourceCulture);
            }
        }
        
        internal static string pvAPIEmployeeDetailView {
            get {
                return ResourceManager.GetString("pvAPIEmployeeDetailView", resourceCulture);
            }
        }
        
        internal static string pvAPIEmployeeEmailView {
            get {
                return ResourceManager.GetString("pvAPIEmployeeEmailView", resourceCulture);
            }
        }
        
        internal static string pvAPIEmployeeLeaveView {
            get {
                return ResourceManager.GetString("pvAPIEmployeeLeaveView", resourceCulture);
            }
        }
        
        internal static string pvAPIEmployeeSuperContView {
            get {
                return ResourceManager.GetString("pvAPIEmployeeSuperContView", resourceCulture);
            }
        }
        
        internal static string pvAPIEmployeeTransactionSummary {
            get {
                return ResourceManager.GetString("pvAPIEmployeeTransactionSummary", resourceCulture);
            }
        }
        
        internal static string pvAPIEmployeeView {
            get {
                return ResourceManager.GetString("pvAPIEmployeeView", resourceCulture);
            }
        }
        
        internal static string PvAPILeaveBalanceExportByFrequencyView {
            get {
                return ResourceManager.GetString("PvAPILeaveBalanceExportByFrequencyView", resourceCulture);
            }
        }
        
        internal static string pvAPILeaveBalanceExportIntegView {
            get {
                return ResourceManager.GetString("pvAPILeaveBalanceExportIntegView", resourceCulture);
            }
        }
        
        internal static string pvAPILeaveBalanceExportView {
            get {
                return ResourceManager.GetString("pvAPILeaveBalanceExportView", resourceCulture);
            }
        }
        
        internal static string pvAPILeaveReasonsLiveExtended {
            get {
                return ResourceManager.GetString("pvAPILeaveReasonsLiveExtended", resourceCulture);
            }
        }
        
        internal static string pvAPIPayEvnt0002 {
            get {
                return ResourceManager.GetString("pvAPIPayEvnt0002", resourceCulture);
            }
        }
        
        internal static string pvAPIPayEvnt0002Emp {
            get {
                return ResourceManager.GetString("pvAPIPayEvnt0002Emp", resourceCulture);
            }
        }
        
        internal static string pvAPIPayEvnt0002EmpAllowanceItem {
            get {
                return ResourceManager.GetString("pvAPIPayEvnt0002EmpAllowanceItem", resourceCulture);
            }
        }
        
        internal static string pvAPIPayEvnt0002EmpByLocation {
            get {
                return ResourceManager.GetString("pvAPIPayEvnt0002EmpByLocation", resourceCulture);
            }
        }
        
        internal static string pvAPIPayEvnt0002EmpDeductionItem {
            get {
                return ResourceManager.GetString("pvAPIPayEvnt0002EmpDeductionItem", resourceCulture);
            }
        }
        
        internal static string pvAPIPayEvnt0002EmpEtp {
            get {
                return ResourceManager.GetString("pvAPIPayEvnt0002EmpEtp", resourceCulture);
            }
        }
        
        internal static string pvAPIPayEvnt0003 {
            get {
                return ResourceManager.GetString("pvAPIPayEvnt0003", resourceCulture);
            }
        }
        
        internal static string pvAPIPayEvnt0003Emp {
            get {
                return ResourceManager.GetString("pvAPIPayEvnt0003Emp", resourceCulture);
            }
        }
        
        internal static string pvAPIPayEvnt0003EmpAllowanceItem {
            get {
                return ResourceManager.GetString("pvAPIPayEvnt0003EmpAllowanceItem", resourceCulture);
            }
        }
        
        internal static string pvAPIPayEvnt0003EmpByLocation {
            get {
                return ResourceManager.GetString("pvAPIPayEvnt0003EmpByLocation", resourceCulture);
            }
        }
        
        internal static string pvAPIPayEvnt0003EmpDeductionItem {
            get {
                return ResourceManager.GetString("pvAPIPayEvnt0003EmpDeductionItem", resourceCulture);
            }
        }
        
        internal static string pvAPIPayEvnt0003EmpEtp {
            get {
                return ResourceManager.GetString("pvAPIPayEvnt0003EmpEtp", resourceCulture);
            }
        }
        
        internal static string pvAPIPayEvnt0004 {
            get {
                return ResourceManager.GetString("pvAPIPayEvnt0004", resourceCulture);
            }
        }
        
        internal static string pvAPIPayEvnt0004Emp {
            get {
                return ResourceManager.GetString("pvAPIPayEvnt0004Emp", resourceCulture);
            }
        }
        
        internal static string pvAPIPayEvnt0004EmpAllowanceItem {
            get {
                return ResourceManager.GetString("pvAPIPayEvnt0004EmpAllowanceItem", resourceCulture);
            }
        }
        
        internal static string pvAPIPayEvnt0004EmpByLocation {
            get {
                return ResourceManager.GetString("pvAPIPayEvnt0004EmpByLocation", resourceCulture);
            }
        }
        
        internal static string pvAPIPayEvnt0004EmpDeductionItem {
            get {
                return ResourceManager.GetString("pvAPIPayEvnt0004EmpDeductionItem", resourceCulture);
            }
        }
        
        internal static string pvAPIPayEvnt0004EmpEtp {
            get {
                return ResourceManager.GetString("pvAPIPayEvnt0004EmpEtp", resourceCulture);
            }
        }
        
        internal static string pvAPIPayEvnt0004EmpIncomeStream {
            get {
                return ResourceManager.GetString("pvAPIPayEvnt0004EmpIncomeStream", resourceCulture);
            }
        }
        
        internal static string pvAPIPayEvnt0004EmpLumpSumPayment {
            get {
                return ResourceManager.GetString("pvAPIPayEvnt0004EmpLumpSumPayment", resourceCulture);
            }
        }
        
        internal static string pvAPIPayEvnt0004EmpPaidLeave {
            get {
                return ResourceManager.GetString("pvAPIPayEvnt0004EmpPaidLeave", resourceCulture);
            }
        }
        
        internal static string pvAPIPayEvnt0004EmpRfb {
            get {
                return ResourceManager.GetString("pvAPIPayEvnt0004EmpRfb", resourceCulture);
            }
        }
        
        internal static string pvAPIPayEvnt0004EmpSalarySacrifice {
            get {
                return ResourceManager.GetString("pvAPIPayEvnt0004EmpSalarySacrifice", resourceCulture);
            }
        }
        
        internal static string pvAPIPayEvnt0004EmpSuperEntitlementYtd {
            get {
                return ResourceManager.GetString("pvAPIPayEvnt0004EmpSuperEntitlementYtd", resourceCulture);
            }
        }
        
        internal static string pvAPITfnd0003PayrollCompanyView {
            get {
                return ResourceManager.GetString("pvAPITfnd0003PayrollCompanyView", resourceCulture);
            }
        }
        
        internal static string pvAPITfnd0003TfnDecView {
            get {
                return ResourceManager.GetString("pvAPITfnd0003TfnDecView", resourceCulture);
            }
        }
        
        internal static string spAPIAddDedsView {
            get {
                return ResourceManager.GetString("spAPIAddDedsView", resourceCulture);
            }
        }
        
        internal static string spAPIAllPaymentSummaryDataView {
            get {
                return ResourceManager.GetString("spAPIAllPaymentSummaryDataView", resourceCulture);
            }
        }
        
        internal static string spAPIEmployeeChangedView {
            get {
                return ResourceManager.GetString("spAPIEmployeeChangedView", resourceCulture);
            }
        }
        
        internal static string spAPIEmployeeLeaveBalancesChangedSinceView {
            get {
                return ResourceManager.GetString("spAPIEmployeeLeaveBalancesChangedSinceView", resourceCulture);
            }
        }
        
        internal static string spAPIEmployeesMatchingPayFrequencyView {
            get {
                return ResourceManager.GetString("spAPIEmployeesMatchingPayFrequencyView", resourceCulture);
            }
        }
        
        internal static string spAPIEmployeeView {
            get {
                return ResourceManager.GetString("spAPIEmployeeView", resourceCulture);
            }
        }
        
        internal static string spAPIGetTotalUnprocessedHours {
            get {
                return ResourceManager.GetString("spAPIGetTotalUnprocessedHours", resourceCulture);
            }
        }
        
        internal static string spAPIPayAdvicePDFDetailsAfterChangedSinceView {
            get {
                return ResourceManager.GetString("spAPIPayAdvicePDFDetailsAfterChangedSinceView", resourceCulture);
            }
        }
        
        internal static string spAPIPayAdvicePDFIdsView {
            get {
                return ResourceManager.GetString("spAPIPayAdvicePDFIdsView", resourceCulture);
            }
        }
        
        internal static string spAPIPayAdvicePDFView {
            get {
                return ResourceManager.GetString("spAPIPayAdvicePDFView", resourceCulture);
            }
        }
        
        internal static string spAPIPayAdviceSummaryIdsAfterChangedSinceView {
            get {
                return ResourceManager.GetString("spAPIPayAdviceSummaryIdsAfterChangedSinceView", resourceCulture);
            }
        }
        
        internal static string spAPIPayAdviceSummaryIdsView {
            get {
                return ResourceManager.GetString("spAPIPayAdviceSummaryIdsView", resourceCulture);
            }
        }
        
        internal static string spAPIPayAdviceSummaryView {
            get {
                return ResourceManager.GetString("spAPIPayAdviceSummaryView", resourceCulture);
            }
        }
        
        internal static string spAPIPayClassesView {
            get {
                return ResourceManager.GetString("spAPIPayClassesView", resourceCulture);
            }
        }
        
        internal static string spAPIPaymentSummaryDataPDFIdsView {
            get {
                return ResourceManager.GetString("spAPIPaymentSummaryDataPDFIdsView", resourceCulture);
            }
        }
        
        internal static string spAPIPaymentSummaryDataView {
            get {
                return ResourceManager.GetString("spAPIPaymentSummaryDataView", resourceCulture);
            }
        }
        
        internal static string spAPIPaymentSummaryPDFView {
            get {
                return ResourceManager.GetString("spAPIPaymentSummaryPDFView", resourceCulture);
            }
        }
        
        internal static string spAPIPayPeriodDetailsView {
            get {
                return ResourceManager.GetString("spAPIPayPeriodDetailsView", resourceCulture);
            }
        }
        
        internal static string spAPISinglePayAdvicePDFChangedBy {
            get {
                return ResourceManager.GetString("spAPISinglePayAdvicePDFChangedBy", resourceCulture);
            }
        }
        
        internal static string spAPISinglePayAdvicePDFView {
            get {
                return ResourceManager.GetString("spAPISinglePayAdvicePDFView", resourceCulture);
            }
        }
        
        internal static string spAPISinglePayAdviceSummaryByParamsView {
            get {
                return ResourceManager.GetString("spAPISinglePayAdviceSummaryByParamsView", resourceCulture);
            }
        }
        
        internal static string spAPISinglePayAdviceSummaryView {
            get {
                return ResourceManager.GetString("spAPISinglePayAdviceSummaryView", resourceCulture);
            }
        }
        
        internal static string spAPISinglePaymentSummaryPDFView {
            get {
                return ResourceManager.GetString("spAPISinglePaymentSummaryPDFView", resourceCulture);
            }
        }
        
        internal static string spFinaliseGetEmpLeaveBalances {
            get {
                return ResourceManager.GetString("spFinaliseGetEmpLeaveBalances", resourceCulture);
            }
        }
        
        internal static string spGetUnpaidLeaveFinaliseBalance {
            get {
                return ResourceManager.GetString("spGetUnpaidLeaveFinaliseBalance", resourceCulture);
            }
        }
    }
}
