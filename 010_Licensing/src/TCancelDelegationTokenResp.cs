/*
 * Carries one required TStatus and moves it through a TProtocol as struct field 1. Read builds a
 * new TStatus and lets it read itself from the same protocol, passing other fields to
 * TProtocolUtil.C; Write emits field 1 and calls Status().Write for the body.
 */
#pragma warning disable 162
#pragma warning disable 219
#pragma warning disable 414

using System;
using System.Text;
using Licensing;

#pragma warning disable 1591

	[Serializable]
	internal class TCancelDelegationTokenResp : TBase, IStructLike
	{
		/// <summary>
		/// Required: Read throws TProtocolException(1) when no struct-typed field 1 arrived.
		/// </summary>
		private TStatus _status;

        [System.Runtime.CompilerServices.SpecialName]
		public TStatus Status()
		{
			TStatus result = _status;
			return result;
		}

        [System.Runtime.CompilerServices.SpecialName]
		public void Status(TStatus value)
		{
			this._status = value;
		}
		public TCancelDelegationTokenResp()
		{
		}

		public void Read(TProtocol iprot)
		{
			bool isset_status = false;

			iprot.M();
			try
			{
				iprot.QI();
				while (true)
				{
					TField field = iprot.QO();
					if (field.T() == TType.Stop)
					{
						break;
					}

					switch (field.J())
					{
						case 1:
							if (field.T() == TType.Struct)
							{
								// A fresh TStatus is created each time, so a repeated field 1
								// replaces the earlier value instead of merging into it.
								Status(new TStatus());
								Status().Read(iprot);
								isset_status = true;
							}
							else
							{
								TProtocolUtil.C(iprot, field.T());
							}
							break;
						default:
							TProtocolUtil.C(iprot, field.T());
							break;
					}
					iprot.Qc();
				}
				iprot.QE();
				if (!isset_status)
					throw new TProtocolException(1);
			}
			finally
			{
				iprot.K();
			}
		}

		public void Write(TProtocol oprot)
		{
			oprot.M();
			try
			{
				TStruct tStruct = new TStruct("TCancelDelegationTokenResp");
				oprot.Qy(tStruct);

				TField field = new TField();
				field.i("status");
				field.X(TType.Struct);
				field.d(1);
				oprot.QL(field);
				// Status must be set before Write; the nested struct writes its own contents
				// between the QL and QD calls.
				Status().Write(oprot);
				oprot.QD();
				oprot.QA();
				oprot.Qm();
			}
			finally
			{
				oprot.K();
			}
		}
			
		public override string ToString()
		{
			StringBuilder __sb = new StringBuilder("TCancelDelegationTokenResp(");
			__sb.Append(", Status: ");
			// With no status set this yields TCancelDelegationTokenResp(, Status: <null>).
			__sb.Append(Status() == null ? "<null>" : Status().ToString());
			__sb.Append(")");
			return __sb.ToString();
		}
	}
#pragma warning restore 1591
