/// <summary>
/// Carries a session-close response whose only content is a required status struct, sent as field 1
/// over the Thrift-style protocol. Read consumes fields until a Stop marker. It accepts field 1
/// only when typed as a struct and skips any other field. Once the struct ends, it fails if no
/// status arrived. Write always emits that field and then the stop marker. Both directions track
/// nesting through the protocol's recursion-depth counter.
/// </summary>
[System.Serializable]
internal class TCloseSessionResp : Licensing.TBase, Licensing.IStructLike
{
  private TStatus status;
  [System.Runtime.CompilerServices.SpecialName]
  public TStatus GetStatus()
  {
    TStatus result = status;
    return result;
  }
  [System.Runtime.CompilerServices.SpecialName]
  public void SetStatus(TStatus value)
  {
    status = value;
  }
  public TCloseSessionResp()
  {
  }
  public void Read(Licensing.TProtocol protocol)
  {
    // The increment is paired with the decrement in the finally block, so nesting depth is
    // restored whether the read completes or throws.
    protocol.IncrementRecursionDepth();
    try
    {
      bool isSetStatus = false;
      protocol.ReadStructBegin();
      while (true)
      {
        Licensing.TField field = protocol.ReadFieldBegin();
        if (field.GetFieldType() == Licensing.TType.Stop)
        {
          break;
        }
        // Only id 1 is recognised. A mismatched type on id 1 is skipped just like an unknown id,
        // which leaves isSetStatus false.
        short id = field.GetId();
        if (id == 1)
        {
          if (field.GetFieldType() == Licensing.TType.Struct)
          {
            // Each occurrence of field 1 replaces status with a freshly read TStatus, so if the
            // field repeats, the last one wins.
            SetStatus(new TStatus());
            GetStatus().Read(protocol);
            isSetStatus = true;
          }
          else
          {
            Licensing.TProtocolUtil.Skip(protocol, field.GetFieldType());
          }
        }
        else
        {
          Licensing.TProtocolUtil.Skip(protocol, field.GetFieldType());
        }
        protocol.ReadFieldEnd();
      }
      protocol.ReadStructEnd();
      // This runs after ReadStructEnd, so the missing-field exception comes only once the stream
      // is positioned past this struct.
      if (!isSetStatus)
      {
        throw new Licensing.TProtocolException(Licensing.TProtocolExceptionType.MissingRequiredField);
      }
    }
    finally
    {
      protocol.DecrementRecursionDepth();
    }
  }
  public void Write(Licensing.TProtocol protocol)
  {
    protocol.IncrementRecursionDepth();
    try
    {
      Licensing.TStruct structure = new Licensing.TStruct("TCloseSessionResp");
      protocol.WriteStructBegin(structure);
      Licensing.TField field;
      field = default(Licensing.TField);
      field.SetName("status");
      field.SetFieldType(Licensing.TType.Struct);
      field.SetId(1);
      protocol.WriteFieldBegin(field);
      // Status is dereferenced directly here, so the field must be set before writing.
      GetStatus().Write(protocol);
      protocol.WriteFieldEnd();
      protocol.WriteFieldStop();
      protocol.WriteStructEnd();
    }
    finally
    {
      protocol.DecrementRecursionDepth();
    }
  }
  public override string ToString()
  {
    System.Text.StringBuilder builder = new System.Text.StringBuilder("TCloseSessionResp(");
    builder.Append(", Status: ");
    builder.Append(GetStatus() == null ? "<null>" : GetStatus().ToString());
    builder.Append(")");
    string result = builder.ToString();
    return result;
  }
}
