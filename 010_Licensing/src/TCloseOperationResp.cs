/// <summary>
/// Serializes and deserializes a response that carries one required status struct as field 1, using
/// the Thrift-style protocol's read and write calls. Read walks the incoming fields until the Stop
/// marker. It keeps field 1 only when it arrives as a struct, skips everything else, and rejects
/// input that never supplied the status. Write emits the status and then the stop marker. Both
/// methods bracket their work with the protocol's recursion-depth counter.
/// </summary>
[System.Serializable]
internal class TCloseOperationResp : Licensing.TBase, Licensing.IStructLike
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
  public TCloseOperationResp()
  {
  }
  public void Read(Licensing.TProtocol protocol)
  {
    // The depth is raised before any reading and lowered in the finally block, so the counter
    // stays balanced even when a nested read or the required-field check throws.
    protocol.IncrementRecursionDepth();
    try
    {
      bool isSetStatus = false;
      protocol.ReadStructBegin();
      // Fields are taken in whatever order they arrive. An unknown id, or a field 1 of a type
      // other than Struct, is skipped, so extra fields from the peer do not break the read.
      while (true)
      {
        Licensing.TField field = protocol.ReadFieldBegin();
        if (field.GetFieldType() == Licensing.TType.Stop)
        {
          break;
        }
        short id = field.GetId();
        if (id == 1)
        {
          if (field.GetFieldType() == Licensing.TType.Struct)
          {
            // A new TStatus is built each time field 1 appears, so a duplicated field 1 leaves the
            // later value in place.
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
      // The check runs only after the whole struct has been consumed, so input without field 1 is
      // fully read and then raises MissingRequiredField.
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
      Licensing.TStruct structure = new Licensing.TStruct("TCloseOperationResp");
      protocol.WriteStructBegin(structure);
      Licensing.TField field;
      field = default(Licensing.TField);
      field.SetName("status");
      field.SetFieldType(Licensing.TType.Struct);
      field.SetId(1);
      protocol.WriteFieldBegin(field);
      // Status is written with no null check, so it must be set before Write is called.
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
    System.Text.StringBuilder builder = new System.Text.StringBuilder("TCloseOperationResp(");
    builder.Append(", Status: ");
    builder.Append(GetStatus() == null ? "<null>" : GetStatus().ToString());
    builder.Append(")");
    string result = builder.ToString();
    return result;
  }
}
