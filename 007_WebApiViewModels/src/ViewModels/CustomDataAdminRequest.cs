using System;

namespace WebApiViewModels.ViewModels
{
    /// <summary>
    /// Request object for admin requests to the CustomData generic models
    /// </summary>
    public class CustomDataAdminRequest
    {
        /// <summary>
        /// Nullable filters mean no restriction when left null. Format is "json" unless the caller
        /// sets it.
        /// </summary>
        public DateTime? StartDate { get; set; }
        public DateTime? EndDate { get; set; }
        public string DatasetName { get; set; }
        public string AppInstanceId { get; set; }
        public string ValueFilterKey { get; set; }
        public string ValueFilterValue { get; set; }
        public int? Page { get; set; }
        public int? PageSize { get; set; }
        public string Format { get; set; } = "json";
    }
}
