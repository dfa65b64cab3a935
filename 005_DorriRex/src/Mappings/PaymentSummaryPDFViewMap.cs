/*
 * Holds two maps built by the same reflection loop. PaymentSummaryPDFView reads from the query in
 * ResourceHelper.SpAPISinglePaymentSummaryPDFView, while PaymentSummaryDataView has no subselect
 * of its own. Both skip a property named PDFType, so NHibernate never loads it from the database.
 */
using FluentNHibernate.Mapping;
using FluentNHibernate;
using DorriRex.Utils;
using System.Reflection;
using WebApiViewModels.PayrollViewModels;

namespace DorriRex.Mappings
{
    public class PaymentSummaryPDFViewMap : ClassMap<PaymentSummaryPDFView>
    {
        public PaymentSummaryPDFViewMap()
        {
            var paySummaryPdfView = ResourceHelper.SpAPISinglePaymentSummaryPDFView;
            base.Subselect(paySummaryPdfView);

            PropertyInfo[] payAdvicePdfPropertyInfo = typeof(PaymentSummaryPDFView).GetProperties();
            foreach (var property in payAdvicePdfPropertyInfo)
            {
                if (property.Name.StartsWith("id"))
                {
                    base.Id(Reveal.Member<PaymentSummaryPDFView>(property.Name));
                }
                else if (property.Name != "PDFType")
                {
                    base.Map(Reveal.Member<PaymentSummaryPDFView>(property.Name));
                }
            }
        }
    }
    public class PaymentSummaryDataViewMap : ClassMap<PaymentSummaryDataView>
    {
        public PaymentSummaryDataViewMap()
        {
            // There is no Subselect or Table call here, so the table name follows
            // FluentNHibernate's default naming for PaymentSummaryDataView.
            PropertyInfo[] payAdvicePdfPropertyInfo = typeof(PaymentSummaryDataView).GetProperties();
            foreach (var property in payAdvicePdfPropertyInfo)
            {
                if (property.Name.StartsWith("id"))
                {
                    base.Id(Reveal.Member<PaymentSummaryDataView>(property.Name));
                }
                else if (property.Name != "PDFType")
                {
                    base.Map(Reveal.Member<PaymentSummaryDataView>(property.Name));
                }
            }
        }
    }
}
