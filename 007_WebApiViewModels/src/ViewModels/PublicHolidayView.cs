/*
 * Holds public holiday records and an exported pay advice record. The holiday class has a
 * location, a non-nullable date, a description capped at 255 characters, and creation and
 * modification audit fields, of which only the creation time is a data member. The second class
 * holds an exported pay advice document: employee and period identifiers, gross pay, file name and
 * type, and the document bytes.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;


namespace WebApiViewModels.ViewModels
{
    public class PublicHolidayView : IExtensibleDataObject
    {
        public PublicHolidayView()
        {

        }

        public ExtensionDataObject ExtensionData { get; set; }

        [DataMember]
        public int? PublicHolidayId { get; set; }
        [DataMember]
        [StringLength(255)]
        public string Location { get; set; }
        /// <summary>
        /// Non-nullable, so a holiday always carries a date; an unset one holds DateTime.MinValue.
        /// </summary>
        [DataMember]
        public DateTime PublicHolidayDate { get; set; }
        [DataMember]
        [StringLength(255)]
        public virtual string PublicHolidayDescription { get; set; }
        [DataMember]
        public DateTime? CreateDateTime { get; set; }
        public string UserName { get; set; }
        public string ModifiedUserName { get; set; }
        public DateTime? ModifiedDateTime { get; set; }
    }

    public class SagePeoplePDFExportView_OLD
    {
        public int idAttachment { get; set; }

        public string EmpCode { get; set; }

        public int EmpId { get; set; }

        public int AdviceNumber { get; set; }

        public DateTime PeriodStart { get; set; }

        public DateTime PeriodEnd { get; set; }

        public virtual DateTime PayAdviceDate { get; set; }

        public int PeriodID { get; set; }

        /// <summary>
        /// Gross pay is a float here, while PayAdviceView uses nullable doubles for its totals.
        /// </summary>
        public float GrossPay { get; set; }

        public string FileType { get; set; }

        public string FileName { get; set; }

        public DateTime PayDate { get; set; }

        public int SagePeopleId { get; set; }

        public DateTime DateCreated { get; set; }

        public byte[] PDFContents { get; set; }
    }
}
