/*
 * Leave helpers compute when long-service leave is due and the daily accrual rate. The entitlement
 * date adds a period in days, months or years to a start date. The accrual rate picks a milestone
 * rate row and then converts its rate by calculation type.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using EvlaVo.Utils;
using WebApiViewModels.FenteVikPayrollViewModels;

namespace EvlaVo.Utils
{
    public static class WeLeaveTypeHelper
    {
        public static DateTime? GetEntitlementDate(WeEmpLslEntitledDateView lslDateView)
        {
            DateTime? entitlementDate = null;

            // A null view or a null unit yields null. A unit outside 0 to 2, or a missing start
            // date, also leaves the result null.
            if (lslDateView?.EntitlementUnit == null)
            {
                return entitlementDate;
            }

            // A calc-date flag of 0 counts from EmploymentDate; any other value counts from
            // AwardDate. For example, unit 2 with period 10 gives the start date plus 10 years.
            if (lslDateView.EntitlementCalcDate == 0)
            {
                // Calc from date of employment
                switch (lslDateView.EntitlementUnit)
                {
                    case 0:
                        // A null EntitlementPeriod counts as zero, as in the month and
                        // year branches.
                        entitlementDate = lslDateView.EmploymentDate?.AddDays(lslDateView.EntitlementPeriod ?? 0);
                        break;

                    case 1:
                        entitlementDate = lslDateView.EmploymentDate?.AddMonths(lslDateView.EntitlementPeriod ?? 0);
                        break;

                    case 2:
                        entitlementDate = lslDateView.EmploymentDate?.AddYears(lslDateView.EntitlementPeriod ?? 0);
                        break;
                }
            }
            else
            {
                switch (lslDateView.EntitlementUnit)
                {
                    // Calc from date of entitlement
                    case 0:
                        entitlementDate = lslDateView.AwardDate?.AddDays(lslDateView.EntitlementPeriod ?? 0);
                        break;

                    case 1:
                        entitlementDate = lslDateView.AwardDate?.AddMonths(lslDateView.EntitlementPeriod ?? 0);
                        break;

                    case 2:
                        entitlementDate = lslDateView.AwardDate?.AddYears(lslDateView.EntitlementPeriod ?? 0);
                        break;
                }
            }

            return entitlementDate;
        }

        public static double? GetDailyAccrualRate(IList<WeLslAccrualRateView> lslAccrualRates)
        {
            // Get rate by Employment Days Range
            var lslRateEmp = lslAccrualRates.FirstOrDefault(l => l.DaysEmployed > 0 && l.DaysEmployed < 999999);
            // The milestone row is the first with DaysEmployed between 0 and 999999. That row must
            // exist and have EntitlementCalcDate and a start date, or the Value access and the
            // casts throw.
            var lslStartDateEmp = lslRateEmp.EntitlementCalcDate.Value != 0 ? lslRateEmp.AwardDate : lslRateEmp.EmploymentDate;
            var rateHitDateEmp = lslStartDateEmp?.AddDays((int)lslRateEmp.DaysEmployed);

            // If start plus DaysEmployed is still after now, the milestone row's rate applies;
            // otherwise the row marked 999999 applies.
            if (DateTime.Compare((DateTime)rateHitDateEmp, DateTime.UtcNow) > 0)
            {
                // Not hit milestone, should get prior rate
                return CalculateRate(lslRateEmp);
            }

            // Hit Milestone, return new rate
            var lslRate = lslAccrualRates.FirstOrDefault(l => l.DaysEmployed == 999999);

            return CalculateRate(lslRate);
        }

        /// <summary>
        /// Type 1 and any unknown type give 0.
        /// </summary>
        public static double CalculateRate(WeLslAccrualRateView lslRate)
        {
            var rate = 0.0;

            switch (lslRate.CalculationType)
            {
                case 1:
                    rate = 0;
                    break;

                case 2:
                    // Divides Rate by 365, so a Rate of 730 gives 2.
                    rate = (double)(lslRate.Rate / 365);
                    break;

                case 4:
                    rate = (double)lslRate.Rate;
                    break;

                case 5:
                    // Multiplies Rate by 12 before dividing by 365, so a Rate of 365 gives 12.
                    rate = (double)((lslRate.Rate * 12) / 365);
                    break;

                default:
                    rate = 0;
                    break;
            }

            return rate;
        }
    }
}
