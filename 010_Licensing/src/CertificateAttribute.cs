using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;

namespace Licensing
{
	/// <summary>
	/// Holds one certificate extension.
	/// </summary>
    internal sealed class CertificateAttribute : ObjectBase
	{
      private string name;
      private byte[] value;
      private bool critical;

      /// <summary>
      /// Creates an extension entry.
      /// </summary>
      /// <param name="oid">Extension OID</param>
      /// <param name="data">Extension bytes</param>
      /// <param name="isCritical">Whether the extension is critical</param>
      public CertificateAttribute(string oid, byte[] data, bool isCritical)
      {
        name = oid;
          value = data;
          critical = isCritical;
      }

      /// <summary>
      /// Returns the extension OID.
      /// </summary>
      public string GetName()
      {
        string oid = name;
        return oid;
      }
      /// <summary>
      /// Returns the extension bytes.
      /// </summary>
      public byte[] GetBytes()
      {
          byte[] data = value;
        return data;
      }

      /// <summary>
      /// Returns whether the extension is critical.
      /// </summary>
      public bool IsCritical()
      {
        bool isCritical;
        isCritical = critical;
        return isCritical;
      }
      
      /// <summary>
      /// Replaces the extension bytes with a copy of the given data.
      /// </summary>
      /// <param name="data">Extension bytes</param>
      public void SetValue(byte[] data)
      {
        value = StringUtil.q(data);
      }



        /// <summary>
        /// Creates a shallow copy.
        /// </summary>
        public override object Clone()
        {
            object copy;
            copy = MemberwiseClone();
            return copy;
        }



	}
}
