/*
 * Holds one logged error as settable virtual properties: id, timestamp, parameter text, message
 * and call type.
 */
using System;

namespace WebApiViewModels.FenteVikParyollViewModels
{
    public class BranelorLogsErrorView
    {
        public virtual int Id { get; set; }
        /// <summary>
        /// When never set, this value-type property holds DateTime.MinValue rather than null.
        /// </summary>
        public virtual DateTime BranelorLogsDateTime { get; set; }
        public virtual string BranelorParams { get; set; }
        public virtual string ErrorMessage { get; set; }
        public virtual string CallType { get; set; }
    }
}
