using System;
using System.ComponentModel.DataAnnotations;
using System.Xml.Serialization;

namespace WebApiViewModels.SbrViewModels.Ato.PayEvnt
{
    [Serializable]
    [System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.81.0")]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [XmlType(Namespace = "http://www.sbr.gov.au/ato/payevnt")]
    public class Payroll
    {
        private int interactionRecordCtField;

        [XmlElement(DataType = "date")]
        public DateTime PaymentRecordTransactionD { get; set; }

        [XmlElement]
        public int InteractionRecordCt
        {
            get { return interactionRecordCtField; }
            set
            {
                if (value < 0)
                {
                    throw new ArgumentOutOfRangeException("Parameter must be a non-negative Integer");
                }

                interactionRecordCtField = value;
            }
        }

        public DateTime MessageTimestampGenerationDt { get; set; }

        public string InteractionTransactionId { get; set; }

        public bool AmendmentI { get; set; }

        public IncomeTaxAndRemuneration IncomeTaxAndRemuneration { get; set; }
    }
}
