using System;
using System.Data.Common;

namespace System.Data.CData.ApacheHive {
  /// <summary>
  /// The exception the provider raises for every error, the licence refusal included.
  /// </summary>
  [Serializable]
  public class ApacheHiveException : DbException {
    public ApacheHiveException(string message) : base(message) { }
    public ApacheHiveException(string message, Exception innerException) : base(message, innerException) { }
    public ApacheHiveException(string message, int errorCode) : base(message, errorCode) { }
    protected ApacheHiveException(Runtime.Serialization.SerializationInfo info, Runtime.Serialization.StreamingContext context) : base(info, context) { }
  }
}
