/*
 * Holds a binary column as a list of byte arrays plus a separate byte array named nulls, and moves
 * both through a TProtocol as a struct. Read takes field 1 as a list and field 2 as a string,
 * passes anything else to TProtocolUtil.C, and throws TProtocolException(1) unless both arrived;
 * Write emits the same two ids and types.
 */
#pragma warning disable 162
#pragma warning disable 219
#pragma warning disable 414

using System;
using System.Collections.Generic;
using System.Text;
using Licensing;

#pragma warning disable 1591

	[Serializable]
	internal class TBinaryColumn : TBase, IStructLike
	{
		/// <summary>
		/// Each entry is one binary value; Read installs a new list rather than appending to an
		/// existing one.
		/// </summary>
		private List<byte[]> _values;
		/// <summary>
		/// Stored and sent as one raw byte array with type TType.String; its layout is not
		/// interpreted here.
		/// </summary>
		private byte[] _nulls;

        [System.Runtime.CompilerServices.SpecialName]
		public List<byte[]> Values()
		{
			List<byte[]> result = _values;
			return result;
		}

        [System.Runtime.CompilerServices.SpecialName]
		public void Values(List<byte[]> value)
		{
			this._values = value;
		}

        [System.Runtime.CompilerServices.SpecialName]
		public byte[] Nulls()
		{
			byte[] result = _nulls;
			return result;
		}

        [System.Runtime.CompilerServices.SpecialName]
		public void Nulls(byte[] value)
		{
			this._nulls = value;
		}
		public TBinaryColumn()
		{
		}

		public void Read(TProtocol iprot)
		{
			// These flags record which required fields arrived, so field order in the input does
			// not matter.
			bool isset_values = false;
			bool isset_nulls = false;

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

					// The ids matched here, 1 and 2, are the numbers Write passes to field.d.
					switch (field.J())
					{
						case 1:
							// An id-1 field of another type goes to TProtocolUtil.C and leaves
							// isset_values false, so Read later throws.
							if (field.T() == TType.List)
							{
								Values(new List<byte[]>());
								ThriftListHeader _list758 = iprot.Qf();
								// A header count of 0 yields an empty list that still counts as
								// set.
								for (int _i759 = 0; _i759 < _list758.d(); ++_i759)
								{
									byte[] _elem760;
									_elem760 = iprot.QZ();
									Values().Add(_elem760);
								}
								iprot.Qv();
								isset_values = true;
							}
							else
							{
								TProtocolUtil.C(iprot, field.T());
							}
							break;
						case 2:
							if (field.T() == TType.String)
							{
								Nulls(iprot.QZ());
								isset_nulls = true;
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
				// A missing field throws even if the other one is already stored on this object.
				if (!isset_values)
					throw new TProtocolException(1);
				if (!isset_nulls)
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
				TStruct tStruct = new TStruct("TBinaryColumn");
				oprot.Qy(tStruct);

				TField field = new TField();
				field.i("values");
				field.X(TType.List);
				field.d(1);
				oprot.QL(field);
				{
					// Values().Count is read directly, so Values must be set before Write.
					oprot.QI(new ThriftListHeader(TType.String, Values().Count));
					foreach (byte[] string_item_iter761 in Values())
					{
						{
							oprot.Qk(string_item_iter761);
						}
					}
					oprot.Qt();
				}
				oprot.QD();
				field.i("nulls");
				field.X(TType.String);
				field.d(2);
				oprot.QL(field);
				oprot.Qk(Nulls());
				oprot.QD();
				oprot.QA();
				oprot.Qm();
			}
			finally
			{
				oprot.K();
			}
		}
			
		/// <summary>
		/// Append prints a List or byte array by its type name, not its contents, so values never
		/// appear here.
		/// </summary>
		public override string ToString()
		{
			StringBuilder __sb = new StringBuilder("TBinaryColumn(");
			__sb.Append(", Values: ");
			__sb.Append(Values());
			__sb.Append(", Nulls: ");
			__sb.Append(Nulls());
			__sb.Append(")");
			return __sb.ToString();
		}
	}
#pragma warning restore 1591
