/*
 * Describes where one page sits within a paged result: the page number and size, total item and
 * page counts, how many items this page holds, and whether pages exist before and after it. Every
 * member is marked Required and DataMember, and nothing in the class computes or cross-checks the
 * values.
 */
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;

namespace WebApiViewModels.ViewModels
{
    [DataContract]
    public class PageInfo
    {
        [Required]
        [DataMember]
        public int Page { get; set; }

        [Required]
        [DataMember]
        public int PageSize { get; set; }

        [Required]
        [DataMember]
        public int TotalCount { get; set; }

        [Required]
        [DataMember]
        public int TotalPages { get; set; }

        [Required]
        [DataMember]
        public int CountThisPage { get; set; }

        [DataMember]
        [Required]
        public bool HasPreviousPage { get; set; }

        [DataMember]
        [Required]
        public bool HasNextPage { get; set; }

    }
}
