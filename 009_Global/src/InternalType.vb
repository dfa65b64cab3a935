' Represents a column data type as a lowercase name (the Enum field) plus a length, scale,
' currency or unit, and converts it to and from strings, .NET types and SQL Server type names. The
' constructor parses text such as "decimalstrict(18,2)" and clamps its parameters, and ToString
' writes the same form back so it can be parsed again. DetectFromValue guesses a type from one
' value. GetCommon merges two types into one that can hold both, and DetectFromValues folds a
' whole sequence through it. The group lists and rank orders come from Enums.InternalType, and
' user-facing labels come from the Types resource file.
Imports System.Text.RegularExpressions

''' <summary>
''' Instances are immutable after construction. Equality compares all five public fields, so
''' text(100) and text(200) are not equal.
''' </summary>
Public Class InternalType
    ''' <summary>
    ''' Group 1 captures the type name and group 3 the text inside the parentheses. For example,
    ''' "decimalstrict(18,2)" gives "decimalstrict" and "18,2".
    ''' </summary>
    Public Shared REGEX As New Regex("^(\w+)(\((.+)\))?$")

    ''' <summary>
    ''' Match results are used only through Match.Value. A string that fails to match therefore
    ''' yields an empty Value rather than Nothing.
    ''' </summary>
    Public Shared CURRENCY_REGEX As New Regex("^[A-Z]{3}$")
    Public Shared UNIT_REGEX As New Regex("^[a-z]*$")

    ''' <summary>
    ''' The conversion and detection methods return these shared instances directly. GetCommon
    ''' relies on reference identity with Time, so a "time" type built elsewhere is not treated the
    ''' same way.
    ''' </summary>
    Public Shared ReadOnly [Boolean] As InternalType = New InternalType("bit")
    Public Shared ReadOnly Int64 As InternalType = New InternalType("int64")
    Public Shared ReadOnly [Double] As InternalType = New InternalType("double")
    Public Shared ReadOnly [Decimal] As InternalType = New InternalType("decimalstrict")

    Public Shared ReadOnly Percentage As InternalType = New InternalType("percentage")
    Public Shared ReadOnly Money As InternalType = New InternalType("money")

    Public Shared ReadOnly [Date] As InternalType = New InternalType("date")
    Public Shared ReadOnly [DateTime] As InternalType = New InternalType("datetime")
    Public Shared ReadOnly [DateTimeOffset] As InternalType = New InternalType("datetimeoffset")
    Public Shared ReadOnly Time As InternalType = New InternalType("time")

    Public Shared ReadOnly [Duration] As InternalType = New InternalType("duration")

    Public Shared ReadOnly Guid As InternalType = New InternalType("guid")

    ''' <summary>
    ''' Both are built with a length of 250, and DetectFromValue uses Text.Length as its cut-off
    ''' between sized and max text.
    ''' </summary>
    Public Shared ReadOnly TextSimple As InternalType = New InternalType("textsimple", 250)
    Public Shared ReadOnly Text As InternalType = New InternalType("text", 250)

    ''' <summary>
    ''' Passing -1 puts Length out of range, so the constructor stores 0, which ToString and ToSql
    ''' render as "(max)".
    ''' </summary>
    Public Shared ReadOnly TextSimpleMax As InternalType = New InternalType("textsimple", -1)
    Public Shared ReadOnly TextMax As InternalType = New InternalType("text", -1)

    ''' <summary>
    ''' Always lowercase, because the constructor lowercases it. Every comparison against it in this
    ''' class is ordinal and case-sensitive.
    ''' </summary>
    Public ReadOnly [Enum] As String
    Public ReadOnly Length As Int32
    Public ReadOnly Scale As Int32
    Public ReadOnly Currency As String
    Public ReadOnly Unit As String

    ''' <summary>
    ''' Explicit parameters take precedence over any parenthesised part of the string. New
    ''' InternalType("text(100)", 50) gets Length 50, and the string's "100" is ignored. Parameters
    ''' from the string arrive as strings, while those from code may be Int32 values.
    ''' ObjectToInteger accepts either.
    ''' </summary>
    Public Sub New(internalType As String, ParamArray parameters() As Object)
        Dim match As Match = REGEX.Match(internalType)

        ' Input such as "text(" or an empty string fails the pattern and raises the project
        ' exception, with the input attached under "InternalType".
        If Not match.Success Then Throw New TalvoLioException("Invalid internal type.", Nothing) From {
            {"InternalType", internalType}
        }

        ' Only the name is lowercased, so "TEXT(100)" and "text(100)" build equal instances.
        [Enum] = match.Groups(1).Value.ToLower()

        ' Splitting on commas gives string pieces. "decimalstrict(18,2)" becomes {"18","2"} here.
        If parameters Is Nothing OrElse parameters.Length = 0 Then
            If match.Groups(3).Success AndAlso parameters IsNot Nothing Then
                parameters = match.Groups(3).Value?.Split(","c)
            End If
        End If

        ' Enum values not listed below keep Length and Scale at 0 and Currency and Unit at
        ' Nothing.
        Select Case [Enum]
            Case "textsimple", "varbinary"
                If parameters.Length > 0 Then Length = ObjectToInteger(parameters(0))

                If Length < 0 OrElse Length > 8000 Then
                    Length = 0
                    Exit Select
                End If

            ' The same rule as textsimple with a 4000 ceiling. For example, "text(5000)" stores 0,
            ' which later prints as "text(max)".
            Case "text"
                If parameters.Length > 0 Then Length = ObjectToInteger(parameters(0))

                If Length < 0 OrElse Length > 4000 Then
                    Length = 0
                    Exit Select
                End If

            ' Both values are read only when two parameters are present, so "decimalstrict(18)"
            ' falls to the default below.
            Case "decimalstrict", "percentage"
                If parameters.Length >= 2 Then
                    Length = ObjectToInteger(parameters(0))
                    Scale = ObjectToInteger(parameters(1))
                End If

                ' A missing or non-positive precision resets both values, so "decimalstrict" and
                ' "decimalstrict(0,5)" both become (28,9).
                If Length <= 0 Then
                    Length = 28
                    Scale = 9

                    Exit Select
                End If

                ' Clamping the precision first lets the scale check compare against the clamped
                ' value. For example, (30,40) becomes (28,28).
                If Length > 28 Then
                    Length = 28
                End If

                If Scale < 0 Then
                    Scale = 0
                    Exit Select
                End If

                ' A scale that fits is kept. For example, (18,2) stays (18,2), while (10,12) falls
                ' through and becomes (10,10).
                If Scale <= Length Then Exit Select

                Scale = Length

            ' Length is fixed at 36 whatever parameters are given.
            Case "guid"
                Length = 36

            ' The unit keeps only a fully lowercase-letter match, so "seconds" passes and
            ' "Seconds" yields an empty string. With no parameter, Unit stays Nothing and defaults
            ' to "seconds" below.
            Case "duration"
                If parameters.Length >= 1 AndAlso parameters(0) IsNot Nothing Then Unit = UNIT_REGEX.Match(parameters(0).ToString()).Value

                If Unit Is Nothing Then
                    Unit = "seconds"
                    Exit Select
                Else
                    Exit Select
                End If

            ' Length and scale are always 19 and 4. Only the currency comes from the parameter,
            ' which must be exactly three capital letters, such as "EUR". With no parameter the
            ' currency defaults to "USD".
            Case "money"
                Length = 19
                Scale = 4

                If parameters.Length >= 1 AndAlso parameters(0) IsNot Nothing Then Currency = CURRENCY_REGEX.Match(parameters(0).ToString()).Value

                If Currency Is Nothing Then
                    Currency = "USD"
                    Exit Select
                Else
                    Exit Select
                End If

            Case "moneysmall"
                Length = 10
                Scale = 4

            ' An out-of-range or missing length becomes 8000 rather than 0, so binary never ends
            ' up in the max form used by the text types.
            Case "binary"
                If parameters.Length >= 1 Then Length = ObjectToInteger(parameters(0))
                If Length <= 0 OrElse Length > 8000 Then Length = 8000
        End Select
    End Sub

    ''' <summary>
    ''' A parameterless constructor kept private.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Lets a string be assigned where an InternalType is expected. Strings beginning with
    ''' "System." are resolved as .NET type names, so "System.Int32" becomes the int32 type, and
    ''' anything else is parsed as an internal type name.
    ''' </summary>
    Public Shared Widening Operator CType(internalType As String) As InternalType
        Return If(
            internalType Is Nothing, Nothing,
            (
                If(
                    internalType.StartsWith("System."), FromDotNet(internalType),
                    New InternalType(internalType)
                )
            ))
    End Operator

    ''' <summary>
    ''' Returns an InternalType argument as the same instance. Any value that is neither a string
    ''' nor an InternalType gives Nothing instead of an error.
    ''' </summary>
    Public Shared Function Parse(type As Object) As InternalType
        If type Is Nothing Then Return Nothing

        If TypeOf type Is String Then
            Dim typeName As String = type.ToString()

            If typeName.StartsWith("System.") Then
                Return FromDotNet(typeName)
            Else
                Return New InternalType(typeName)
            End If
        ElseIf TypeOf type Is InternalType Then
            Return CType(type, InternalType)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Rebuilds from the name, so Currency and Unit are not carried over. The new length and scale
    ''' go through the constructor's clamping.
    ''' </summary>
    Public Function WithLength(length As Integer, Optional scale As Integer = 0) As InternalType
        Return New InternalType([Enum], length, scale)
    End Function

    ''' <summary>
    ''' For text and textsimple, -1 becomes Length 0, the max form. For decimalstrict, -1 triggers
    ''' the (28,9) default.
    ''' </summary>
    Public Function WithMaxLength() As InternalType
        Return New InternalType([Enum], -1)
    End Function

    ''' <summary>
    ''' The comparison is case-sensitive, so the argument must be lowercase, for example "int64".
    ''' </summary>
    Public Function [Is](internalTypeEnum As String) As Boolean
        Return String.Equals([Enum], internalTypeEnum)
    End Function

    Public Shared Function [Is](internalType As InternalType, internalTypeEnum As String) As Boolean
        Return String.Equals(internalType?.Enum, internalTypeEnum)
    End Function

    Public Shared Function [Is](internalType As String, internalTypeEnum As String) As Boolean
        Return String.Equals(Parse(internalType)?.Enum, internalTypeEnum)
    End Function

    ''' <summary>
    ''' Each Is... helper checks list membership by name only. Length, scale and currency play no
    ''' part.
    ''' </summary>
    Public Function IsInteger() As Boolean
        Return Enums.InternalType.Integers.Contains([Enum])
    End Function

    Public Shared Function IsInteger(internalType As InternalType) As Boolean
        Return If(
            internalType Is Nothing, False,
            internalType.IsInteger()
        )
    End Function

    Public Shared Function IsInteger(internalTypeEnum As String) As Boolean
        Return IsInteger(Parse(internalTypeEnum))
    End Function

    Public Function IsNumber() As Boolean
        Return Enums.InternalType.Numbers.Contains([Enum])
    End Function

    Public Shared Function IsNumber(internalType As InternalType) As Boolean
        Return If(
            internalType Is Nothing, False,
            internalType.IsNumber()
        )
    End Function

    Public Shared Function IsNumber(internalTypeEnum As String) As Boolean
        Return IsNumber(Parse(internalTypeEnum))
    End Function

    Public Function IsDate() As Boolean
        Return Enums.InternalType.Dates.Contains([Enum])
    End Function

    Public Shared Function IsDate(internalType As InternalType) As Boolean
        Return If(
            internalType Is Nothing, False,
            internalType.IsDate()
        )
    End Function

    Public Shared Function IsDate(internalTypeEnum As String) As Boolean
        Return IsDate(Parse(internalTypeEnum))
    End Function

    Public Function IsText() As Boolean
        Return Enums.InternalType.Texts.Contains([Enum])
    End Function

    Public Shared Function IsText(internalType As InternalType) As Boolean
        Return If(
            internalType Is Nothing, False,
            internalType.IsText()
        )
    End Function

    Public Shared Function IsText(internalTypeEnum As String) As Boolean
        Return IsText(Parse(internalTypeEnum))
    End Function

    Public Function IsSupported() As Boolean
        Return Enums.InternalType.Supported.Contains([Enum])
    End Function

    Public Function IsDeprecated() As Boolean
        Return Enums.InternalType.Deprecated.Contains([Enum])
    End Function

    ''' <summary>
    ''' A name found in neither the Supported list nor the Deprecated list counts as forbidden.
    ''' </summary>
    Public Function IsForbidden() As Boolean
        Return Not Enums.InternalType.Supported.Contains([Enum]) AndAlso
            Not Enums.InternalType.Deprecated.Contains([Enum])
    End Function

    ''' <summary>
    ''' Produces the string the constructor parses back. For example, "text(max)" is re-read with
    ''' "max" turned into Length 0, which prints as "text(max)" again.
    ''' </summary>
    Public Overrides Function ToString() As String
        Select Case [Enum]
            Case "textsimple", "varbinary"
                If Length > 0 AndAlso Length <= 8000 Then
                    Return String.Format("{0}({1})", [Enum], Length)
                Else
                    Return String.Format("{0}(max)", [Enum])
                End If

            Case "text"
                If Length > 0 AndAlso Length <= 4000 Then
                    Return String.Format("{0}({1})", [Enum], Length)
                Else
                    Return String.Format("{0}(max)", [Enum])
                End If

            Case "decimalstrict", "percentage"
                Return String.Format("{0}({1},{2})", [Enum], Length, Scale)

            Case "money"
                If String.IsNullOrWhiteSpace(Currency) Then
                    Return [Enum]
                Else
                    Return String.Format("{0}({1})", [Enum], Currency)
                End If

            Case "duration"
                If String.IsNullOrWhiteSpace(Unit) Then
                    Return [Enum]
                Else
                    Return String.Format("{0}({1})", [Enum], Unit)
                End If

            Case "binary"
                If Length > 0 Then
                    Return String.Format("{0}({1})", [Enum], Length)
                Else
                    Return [Enum]
                End If

            Case Else
                Return [Enum]
        End Select
    End Function

    ''' <summary>
    ''' Shows the group followed by the name in parentheses. Only the name is shown when there is no
    ''' group or the group text equals the name.
    ''' </summary>
    Public Function GetLabel() As String
        Dim name As String = GetName()
        Dim group As String = GetGroup()

        If group Is Nothing OrElse group = name Then
            Return name
        Else
            Return $"{group} ({name})"
        End If
    End Function

    ''' <summary>
    ''' Sized and max text use different resource keys. Integer types share one label. Duration and
    ''' money insert the localized unit or the currency code into their resource text.
    ''' </summary>
    Public Function GetUserLabel() As String
        Dim label As String = ""

        Select Case [Enum]
            Case "textsimple"
                If Length > 0 AndAlso Length <= 8000 Then
                    label = __(String.Format("StandardUserDataType_{0}", [Enum]))
                Else
                    label = __(String.Format("StandardUserDataType_{0}_max", [Enum]))
                End If

            Case "text"
                If Length > 0 AndAlso Length <= 4000 Then
                    label = __(String.Format("StandardUserDataType_{0}", [Enum]))
                Else
                    label = __(String.Format("StandardUserDataType_{0}_max", [Enum]))
                End If

            Case "byte", "int16", "int32", "int64"
                label = __("StandardUserDataType_integer")

            Case "duration"
                label = String.Format(__("StandardUserDataType_duration"), __(String.Format("DurationUnit_{0}", Unit)))

            Case "money"
                label = String.Format(__("StandardUserDataType_money"), Currency)

            Case Else
                label = GetName()
        End Select

        ' A label with a "{0}" placeholder receives the Length. For example, a textsimple(250)
        ' label shows 250.
        If label IsNot Nothing AndAlso label.Contains("{0}") Then Return String.Format(label, Length.ToString())

        Return label
    End Function

    ''' <summary>
    ''' The resource key is built from the name, such as "InternalType_int64". ResourceManager
    ''' returns Nothing for a key it lacks.
    ''' </summary>
    Public Function GetName() As String
        Return __(String.Format("InternalType_{0}", [Enum]))
    End Function

    ''' <summary>
    ''' The explicit cases are checked before the lists. This puts duration and time under the
    ''' date-time group, and bit and id under their own groups. After that, a name present in
    ''' several lists gets the first of text, number or date.
    ''' </summary>
    Public Function GetGroup() As String
        Select Case [Enum]
            Case "bit"
                Return __("UserDataType_boolean")
            Case "duration", "time"
                Return __("UserDataType_datetime")
            Case "id"
                Return __("UserDataType_id")
        End Select

        If IsText() Then Return __("UserDataType_text")
        If IsNumber() Then Return __("UserDataType_number")
        If IsDate() Then Return __("UserDataType_datetime")

        Return Nothing
    End Function

    ''' <summary>
    ''' Text types with a positive length insert that length into their description. Max text uses
    ''' the "_max" key. All other types reuse the same key as GetName.
    ''' </summary>
    Public Function GetDescription() As String
        Select Case [Enum]
            Case "text", "textsimple"
                If Length > 0 Then
                    Return String.Format(__(String.Format("InternalTypeDescription_{0}", [Enum])), Length.ToString())
                Else
                    Return __(String.Format("InternalTypeDescription_{0}_max", [Enum]))
                End If
            Case Else
                Return __(String.Format("InternalType_{0}", [Enum]))
        End Select
    End Function

    ''' <summary>
    ''' Any field difference counts, including Currency or Unit. For example, money(USD) and
    ''' money(EUR) are not equal.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other As InternalType = TryCast(obj, InternalType)

        Return other IsNot Nothing AndAlso String.Equals([Enum], other.Enum) AndAlso Object.Equals(Length, other.Length) AndAlso Object.Equals(Scale, other.Scale) AndAlso String.Equals(Currency, other.Currency) AndAlso String.Equals(Unit, other.Unit)
    End Function

    ''' <summary>
    ''' Two Nothing values are equal. A Nothing on the left is equal only to Nothing. Everything
    ''' else defers to Equals.
    ''' </summary>
    Public Shared Operator =(a As InternalType, b As InternalType) As Boolean
        Return If(
            a Is Nothing, b Is Nothing,
            a.Equals(b)
        )
    End Operator

    Public Shared Operator <>(a As InternalType, b As InternalType) As Boolean
        Return If(
            a Is Nothing, b IsNot Nothing,
            Not a.Equals(b)
        )
    End Operator

    ''' <summary>
    ''' Replaces the argument with a shared current instance and returns True only when it did.
    ''' Parameters are not carried over, so moneysmall becomes money(USD) whatever its currency was.
    ''' </summary>
    Public Shared Function ConvertDeprecated(ByRef internalType As InternalType) As Boolean
        If internalType Is Nothing Then Return False

        Select Case internalType.Enum
            Case "id", "byte", "int16", "int32"
                internalType = Int64
            Case "single"
                internalType = [Double]
            Case "moneysmall"
                internalType = Money
            Case "datetime_old", "datetimesmall"
                internalType = [DateTime]
            Case Else
                Return False
        End Select

        Return True
    End Function

    ''' <summary>
    ''' Round-trips through Parse and ToString. For example, "int32" or "System.Int32" becomes
    ''' "int64", and "datetime_old" becomes "datetime". A Nothing string returns False and stays
    ''' unchanged, but an unparseable name throws from the constructor.
    ''' </summary>
    Public Shared Function ConvertDeprecated(ByRef type As String) As Boolean
        Dim parsedType As InternalType = Parse(type)

        If ConvertDeprecated(parsedType) Then
            type = parsedType.ToString()

            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Common types map to shared instances. TimeSpan maps to Time itself, which GetCommon's
    ''' identity check depends on.
    ''' </summary>
    Public Shared Function FromDotNet(type As Type) As InternalType
        Select Case type
            Case Nothing, GetType(Object)
                Return Nothing
            Case GetType(Boolean)
                Return InternalType.Boolean
            Case GetType(Int64)
                Return InternalType.Int64
            Case GetType(Double)
                Return InternalType.Double
            Case GetType(Decimal)
                Return InternalType.Decimal
            Case GetType(DateTime)
                Return InternalType.DateTime
            Case GetType(DateTimeOffset)
                Return InternalType.DateTimeOffset
            Case GetType(TimeSpan)
                Return InternalType.Time
            Case GetType(Guid)
                Return InternalType.Guid
            Case GetType(String)
                Return InternalType.Text
            ' These .NET types map to names that ConvertDeprecated later rewrites, except
            ' varbinary, which it leaves alone.
            Case GetType(Byte)
                Return New InternalType("byte")
            Case GetType(Byte())
                Return New InternalType("varbinary")
            Case GetType(Int16)
                Return New InternalType("int16")
            Case GetType(Int32)
                Return New InternalType("int32")
            Case GetType(Single)
                Return New InternalType("single")
        End Select

        ' Any type not matched above lands here, such as Char or UInt32. Only the two numeric
        ' types named get the sized textsimple, and all others get max text.
        Select Case type.FullName
            Case "System.Numerics.BigInteger", "System.Numerics.Complex"
                Return InternalType.TextSimple
            Case Else
                Return InternalType.TextMax
        End Select
    End Function

    ''' <summary>
    ''' The name is resolved with Type.GetType. A name that does not resolve gives a Nothing type
    ''' and so a Nothing result.
    ''' </summary>
    Public Shared Function FromDotNet(type As String) As InternalType
        If String.IsNullOrWhiteSpace(type) Then Return Nothing
        Return FromDotNet(System.Type.GetType(type))
    End Function

    ''' <summary>
    ''' Matching is case-sensitive. Duration and id both map to Int64, and every money and decimal
    ''' variant maps to Decimal.
    ''' </summary>
    Public Shared Function ToDotNet(internalTypeEnum As String) As Type
        Select Case internalTypeEnum
            Case Nothing
                Return Nothing
            Case "bit"
                Return GetType(Boolean)
            Case "byte"
                Return GetType(Byte)
            Case "int16"
                Return GetType(Int16)
            Case "int32"
                Return GetType(Int32)
            Case "int64"
                Return GetType(Int64)
            Case "single"
                Return GetType(Single)
            Case "double"
                Return GetType(Double)
            Case "decimalstrict", "percentage"
                Return GetType(Decimal)
            Case "money", "moneysmall"
                Return GetType(Decimal)
            Case "date", "datetime", "datetime_old", "datetimesmall"
                Return GetType(DateTime)
            Case "datetimeoffset"
                Return GetType(DateTimeOffset)
            Case "time"
                Return GetType(TimeSpan)
            Case "duration"
                Return GetType(Int64)
            Case "id"
                Return GetType(Int64)
            Case "guid"
                Return GetType(Guid)
            Case "binary", "varbinary"
                Return GetType(Byte())
            Case "textsimple", "text"
                Return GetType(String)
            ' An unrecognised name throws, with the name stored in the exception's Data under
            ' "Type".
            Case Else
                Dim unknownTypeException As New NotImplementedException("Unknown internal type.")
                unknownTypeException.Data.Add("Type", internalTypeEnum)
                Throw unknownTypeException
        End Select
    End Function

    ''' <summary>
    ''' A Nothing argument gives Nothing rather than an exception.
    ''' </summary>
    Public Shared Function ToDotNet(internalType As InternalType) As Type
        Return internalType?.ToDotNet()
    End Function

    Public Function ToDotNet() As Type
        Return ToDotNet([Enum])
    End Function

    ''' <summary>
    ''' Reads a SQL type with the same pattern and parameter rules as the constructor, then hands
    ''' the mapped name to it for clamping. For example, "NVARCHAR(100)" becomes text(100), and
    ''' "varchar(max)" becomes textsimple with Length 0.
    ''' </summary>
    Public Shared Function FromSql(sqlType As String, ParamArray parameters() As Object) As InternalType
        Dim match As Match = REGEX.Match(sqlType)

        If Not match.Success Then Throw New TalvoLioException("Invalid SQL type.", Nothing) From {
            {"SqlType", sqlType}
        }

        Dim internalTypeEnum As String = match.Groups(1).Value.ToLower()

        If parameters Is Nothing OrElse parameters.Length = 0 Then
            If match.Groups(3).Success AndAlso parameters IsNot Nothing Then
                parameters = match.Groups(3).Value?.Split(","c)
            End If
        End If

        ' Note the asymmetry: SQL "datetime2" maps to the current datetime type, while SQL
        ' "datetime" maps to the deprecated datetime_old.
        Select Case internalTypeEnum
            Case "bit", "boolean"
                internalTypeEnum = "bit"
            Case "tinyint"
                internalTypeEnum = "byte"
            Case "smallint"
                internalTypeEnum = "int16"
            Case "int"
                internalTypeEnum = "int32"
            Case "bigint", "integer"
                internalTypeEnum = "int64"
            Case "decimal", "numeric"
                internalTypeEnum = "decimalstrict"
            Case "smallmoney", "smallcurrency"
                internalTypeEnum = "moneysmall"
            Case "money", "currency"
                internalTypeEnum = "money"
            Case "float"
                internalTypeEnum = "double"
            Case "real"
                internalTypeEnum = "single"
            Case "time"
                internalTypeEnum = "time"
            Case "date"
                internalTypeEnum = "date"
            Case "datetime2"
                internalTypeEnum = "datetime"
            Case "datetime"
                internalTypeEnum = "datetime_old"
            Case "smalldatetime"
                internalTypeEnum = "datetimesmall"
            Case "datetimeoffset"
                internalTypeEnum = "datetimeoffset"
            ' Parameters pass straight through, so "float(53)" becomes double with its 53 ignored,
            ' because the constructor has no case for double.
            Case "char", "varchar", "text"
                internalTypeEnum = "textsimple"
            Case "nchar", "nvarchar", "ntext", "xml"
                internalTypeEnum = "text"
            Case "uniqueidentifier"
                internalTypeEnum = "guid"
            Case "binary"
                internalTypeEnum = "binary"
            Case "varbinary"
                internalTypeEnum = "varbinary"
            ' Any unrecognised SQL type, for example "sql_variant", becomes text with no length,
            ' which means the max form.
            Case Else
                internalTypeEnum = "text"
        End Select

        Return New InternalType(internalTypeEnum, parameters)
    End Function

    ''' <summary>
    ''' This is not a full inverse of FromSql. Percentage writes decimal and duration writes bigint,
    ''' so reading the result back gives decimalstrict and int64.
    ''' </summary>
    Public Function ToSql() As String
        Select Case [Enum]
            Case Nothing
                Return Nothing

            Case "bit"
                Return "bit"
            Case "byte"
                Return "tinyint"
            Case "int16"
                Return "smallint"
            Case "int32"
                Return "int"
            Case "int64", "duration"
                Return "bigint"
            Case "single"
                Return "real"
            Case "double"
                Return "float"
            ' Length and scale are already clamped by the constructor. For example,
            ' decimalstrict(18,2) gives "decimal(18,2)".
            Case "decimalstrict", "percentage"
                Return String.Format("decimal({0},{1})", Length, Scale)
            Case "money"
                Return "money"
            Case "moneysmall"
                Return "smallmoney"
            Case "date"
                Return "date"
            Case "datetime"
                Return "datetime2"
            Case "datetime_old"
                Return "datetime"
            Case "datetimesmall"
                Return "smalldatetime"
            Case "datetimeoffset"
                Return "datetimeoffset"
            Case "time"
                Return "time"

            Case "id" 'not to be used - should be converted to int64
                Return "bigint"
            Case "guid"
                Return "uniqueidentifier"

            Case "binary"
                Return String.Format("binary({0})", Length)
            Case "varbinary"
                If Length > 0 AndAlso Length <= 8000 Then
                    Return String.Format("varbinary({0})", Length)
                Else
                    Return "varbinary(max)"
                End If

            Case "textsimple"
                If Length > 0 AndAlso Length <= 8000 Then
                    Return String.Format("varchar({0})", Length)
                Else
                    Return "varchar(max)"
                End If
            Case "text"
                If Length > 0 AndAlso Length <= 4000 Then
                    Return String.Format("nvarchar({0})", Length)
                Else
                    Return "nvarchar(max)"
                End If

            Case Else
                Dim unknownTypeException As New NotImplementedException("Unknown internal type.")
                unknownTypeException.Data.Add("Type", [Enum])
                Throw unknownTypeException
        End Select
    End Function

    ''' <summary>
    ''' Non-string values are typed by their runtime .NET type. Strings are tried in a fixed order:
    ''' integer, decimal, double, time, date-time, date-time with offset, and finally text. The
    ''' first parser that accepts the string decides the type.
    ''' </summary>
    Public Shared Function DetectFromValue(value As Object, Optional cultureCode As String = Nothing, Optional ignoreDate As Boolean = False) As InternalType
        If value Is Nothing OrElse IsDBNull(value) Then Return Nothing
        If Not TypeOf value Is String Then Return FromDotNet(value.GetType())

        Dim valueText As String = DirectCast(value, String)

        ' Null, DBNull, empty and whitespace-only strings all give Nothing, so callers must treat
        ' Nothing as "no information".
        If String.IsNullOrWhiteSpace(valueText) Then Return Nothing

        If String.Empty.Equals(valueText) Then Return Nothing

        ' Parsing defaults to the en-US culture. An unknown culture code makes the CultureInfo
        ' constructor throw.
        Dim culture As New Globalization.CultureInfo(If(cultureCode, "en-US"))

        Dim longValue As Long
        Dim decimalValue As Decimal
        Dim doubleValue As Double

        Dim dtTime As TimeSpan
        Dim dtDateTime As DateTime
        Dim dtDateTimeOffset As DateTimeOffset

        ' Integer parsing comes first, so "42" is Int64 and never reaches TimeSpan, which would
        ' also accept it.
        If Long.TryParse(valueText, Globalization.NumberStyles.Integer, culture, longValue) Then Return InternalType.Int64
        ' Percent signs are stripped before this parse, and Currency style allows separators and
        ' symbols but no exponent. For example, "3.5%" becomes Decimal, while "1e5" fails here and
        ' becomes Double on the next line.
        If Decimal.TryParse(valueText.Replace("%", ""), Globalization.NumberStyles.Currency, culture, decimalValue) Then Return InternalType.Decimal
        If Double.TryParse(valueText.Replace("%", ""), Globalization.NumberStyles.Any, culture, doubleValue) Then Return InternalType.Double

        If Not ignoreDate Then
            ' A value such as "12:30" is caught here before the date-time parse sees it.
            If TimeSpan.TryParse(valueText, culture, dtTime) Then Return InternalType.Time

            ' NoCurrentDateDefault stops a time-only string from picking up today's date. Values
            ' whose OLE Automation date falls between 0 and 2 are then treated as times. An
            ' OverflowException from ToOADate is swallowed so the value falls through to the date
            ' checks.
            If System.DateTime.TryParse(valueText, culture, Globalization.DateTimeStyles.NoCurrentDateDefault, dtDateTime) Then
                Try
                    If dtDateTime.ToOADate() >= 0 AndAlso dtDateTime.ToOADate() <= 2 Then
                        Return InternalType.Time
                    End If
                Catch ex As OverflowException
                End Try

                ' A parsed value with no time of day is typed as a plain date.
                If dtDateTime.TimeOfDay = TimeSpan.Zero Then Return InternalType.Date

                ' The Kind is Local or Utc only when the text carried zone information, so such
                ' values get the offset-aware type.
                Select Case dtDateTime.Kind
                    Case DateTimeKind.Local, DateTimeKind.Utc
                        Return InternalType.DateTimeOffset
                    Case Else
                        Return InternalType.DateTime
                End Select
            End If

            If System.DateTimeOffset.TryParse(valueText, culture, Globalization.DateTimeStyles.None, dtDateTimeOffset) Then Return InternalType.DateTimeOffset
        End If

        ' Strings longer than Text's 250 characters go straight to max text. Shorter ones are
        ' textsimple when every character code is below 256, so "café" is textsimple and a string
        ' containing "€" is text.
        If valueText.Length > Text.Length Then
            Return InternalType.TextMax
        Else
            Return If(valueText.All(Function(c) AscW(c) < 256), InternalType.TextSimple, InternalType.Text)
        End If
    End Function

    ''' <summary>
    ''' Nothing and DBNull values are skipped. An empty or all-null sequence therefore returns
    ''' Nothing.
    ''' </summary>
    Public Shared Function DetectFromValues(values As IEnumerable(Of Object), Optional cultureCode As String = Nothing, Optional ignoreDate As Boolean = False) As InternalType
        Dim currentType As InternalType = Nothing

        For Each value As Object In values
            currentType = GetCommon(currentType, value, cultureCode, ignoreDate)
        Next

        Return currentType
    End Function

    ''' <summary>
    ''' Returns a type able to hold values of both arguments. Text beats everything, numbers merge
    ''' by their rank in the Numbers list, and dates merge by their rank in the Dates list. Any
    ''' other mix falls back to textsimple(250).
    ''' </summary>
    Public Shared Function GetCommon(a As InternalType, b As InternalType) As InternalType
        If a = b Then Return a
        If a Is Nothing Then Return b

        ' Between two text types, text wins over textsimple. If either side is max, the result is
        ' max. Otherwise the larger length wins, so textsimple(250) and text(100) give text(250).
        If a.IsText() Then
            If b.IsText() Then
                Dim t = If(a.Enum = "text", a, b)

                Dim alen = If(a?.Length, 1)
                Dim blen = If(b?.Length, 1)

                If alen <= 0 OrElse blen <= 0 Then Return t.WithLength(-1)

                Return t.WithLength(Math.Max(alen, blen))
            End If

            Return a
        End If

        ' A non-text type meeting a text type yields the text type unchanged.
        If b.IsText() Then Return b

        'FROM HERE it's a decimal, integer or dateTime, so it should work below.
        Dim a1 As Integer = Array.IndexOf(Enums.InternalType.Numbers, a.Enum)

        ' The later entry in Numbers wins, with the larger length and the larger scale kept. For
        ' example, decimalstrict(18,2) and decimalstrict(10,4) give decimalstrict(18,4).
        If a1 >= 0 Then
            Dim b1 As Integer = Array.IndexOf(Enums.InternalType.Numbers, b.Enum)

            If b1 >= 0 Then Return (If(b1 > a1, b, a)).WithLength(Math.Max(a.Length, b.Length), Math.Max(a.Scale, b.Scale))
        End If

        ' Only the shared Time instance is ranked as if it were "datetime". It therefore merges
        ' with date-time types instead of falling to text.
        Dim a2 As Integer = Array.IndexOf(Enums.InternalType.Dates, If(a Is Time, "datetime", a.Enum))

        If a2 >= 0 Then
            Dim b2 As Integer = Array.IndexOf(Enums.InternalType.Dates, If(b Is Time, "datetime", b.Enum))

            ' When both types have the same rank, the left type is kept.
            If b2 > a2 Then
                Return b
            ElseIf b2 >= 0 Then
                Return a
            End If
        End If

        ' Reached for number-versus-date mixes and for types in neither list.
        Return InternalType.TextSimple
    End Function

    ''' <summary>
    ''' Folds one more raw value into a running type. Nothing and DBNull leave the type unchanged,
    ''' and the first real value is detected from scratch.
    ''' </summary>
    Public Shared Function GetCommon(currentType As InternalType, newValue As Object, Optional cultureCode As String = Nothing, Optional ignoreDate As Boolean = False) As InternalType
        If newValue Is Nothing OrElse IsDBNull(newValue) Then Return currentType
        If currentType Is Nothing Then Return DetectFromValue(newValue, cultureCode, ignoreDate)

        ' Once max text is reached nothing can widen it further, so later values are not parsed at
        ' all.
        If currentType.Enum = "text" AndAlso currentType.Length <= 0 Then Return currentType

        Dim valueType As InternalType = Nothing

        ' Non-string values are typed from their .NET type. An Object-typed value maps to Nothing,
        ' which leaves the running type as it is.
        If Not TypeOf newValue Is String Then
            valueType = FromDotNet(newValue.GetType())
        Else
            Dim newText As String = DirectCast(newValue, String)
            If String.IsNullOrWhiteSpace(newText) Then Return currentType

            Dim valueText As String = newText.Replace("%", "")
            Dim culture As New Globalization.CultureInfo(If(cultureCode, "en-US"))
            Dim matches As Boolean = Nothing

            ' First checks whether the string still parses as the current type. If it does, the
            ' type is kept unchanged. Types with no case here, such as text or date, leave matches
            ' False, so the value is always re-detected.
            Select Case currentType.Enum
                Case "bit"
                    matches = Boolean.TryParse(valueText, Nothing)

                Case "byte"
                    matches = Byte.TryParse(valueText, Globalization.NumberStyles.Integer, culture, Nothing)
                Case "int16"
                    matches = Int16.TryParse(valueText, Globalization.NumberStyles.Integer, culture, Nothing)
                Case "int32"
                    matches = Int32.TryParse(valueText, Globalization.NumberStyles.Integer, culture, Nothing)
                Case "int64", "duration"
                    matches = Long.TryParse(valueText, Globalization.NumberStyles.Integer, culture, Nothing)

                Case "single"
                    matches = [Single].TryParse(valueText, Globalization.NumberStyles.Any, culture, Nothing)
                Case "double"
                    matches = Double.TryParse(valueText, Globalization.NumberStyles.Any, culture, Nothing)

                Case "decimalstrict", "percentage"
                    matches = Decimal.TryParse(valueText, Globalization.NumberStyles.Any, culture, Nothing)

                ' A value that is a full date-time rather than a time upgrades the running type to
                ' DateTime and still counts as a match. Values that parse as an OLE Automation
                ' date between 0 and 2 keep the type as time.
                Case "time"
                    Dim parsedTime As TimeSpan
                    matches = TimeSpan.TryParse(valueText, culture, parsedTime)

                    If Not matches Then
                        Dim parsedDateTime As DateTime

                        If System.DateTime.TryParse(valueText, culture, Globalization.DateTimeStyles.None, parsedDateTime) Then
                            If parsedDateTime.ToOADate() >= 0 AndAlso parsedDateTime.ToOADate() <= 2 Then
                                matches = True
                                Exit Select
                            End If

                            currentType = InternalType.DateTime
                            matches = True
                        End If
                    End If

                Case "datetime", "datetime_old", "datetimesmall"
                    Dim parsedDateTime As DateTime
                    matches = System.DateTime.TryParse(valueText, culture, Globalization.DateTimeStyles.None, parsedDateTime)

                    Dim parsedDateTimeOffset As DateTimeOffset
                    matches = System.DateTimeOffset.TryParse(valueText, culture, Globalization.DateTimeStyles.None, parsedDateTimeOffset)

                Case "datetimeoffset"
                    Dim parsedDateTimeOffset As DateTimeOffset
                    matches = System.DateTimeOffset.TryParse(valueText, culture, Globalization.DateTimeStyles.None, parsedDateTimeOffset)
            End Select

            ' Only on a mismatch is the value detected on its own. For example, the running type
            ' int64 with the value "3.5" detects Decimal, and the two are then merged by rank.
            If Not matches Then valueType = DetectFromValue(newText, cultureCode, ignoreDate)
        End If

        ' Detection gives Nothing only for whitespace, which was already filtered out, or for
        ' unmapped objects. In those cases the running type is kept.
        If valueType Is Nothing Then Return currentType

        Return GetCommon(currentType, valueType)
    End Function

    ''' <summary>
    ''' Compatible means the destination already covers the source. For example, source int64 and
    ''' destination text merge to text, so the result is True, while the reverse merges to text, not
    ''' int64, so it is False.
    ''' </summary>
    Public Shared Function IsCompatible(sourceType As InternalType, destinationType As InternalType) As Boolean
        If sourceType Is Nothing OrElse destinationType Is Nothing Then Return False
        If sourceType.Is(destinationType.Enum) Then Return True

        Dim commonType As InternalType = GetCommon(sourceType, destinationType)
        Return destinationType.Is(commonType.Enum)
    End Function

    ''' <summary>
    ''' Me is passed as the source and the argument as the destination.
    ''' </summary>
    Public Function IsCompatibleWith(sourceType As InternalType) As Boolean
        Return IsCompatible(Me, sourceType)
    End Function

    ''' <summary>
    ''' Turns a value into a SQL literal for this type: "NULL" for a missing value and "1" or "0"
    ''' for bit.
    ''' </summary>
    Public Function ToSafeSql(value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return "NULL"

        Select Case [Enum]
            Case "bit"
                Return If(CBool(value), "1", "0")
        End Select

        ' Integer types are written through CLng. Other numbers are written in invariant form; a
        ' string without a dot has commas read as the decimal separator.
        If IsInteger() Then Return CLng(value).ToString()
        ' For example, "1,5" becomes "1.5", and "1,000.5" keeps its comma as a thousands separator
        ' and becomes "1000.5". Non-string values are converted with the invariant culture.
        If IsNumber() Then Return If(TypeOf value Is String, Decimal.Parse(If(value.ToString().Contains("."), value.ToString(), value.ToString().Replace(",", ".")), Globalization.NumberStyles.Number Or Globalization.NumberStyles.AllowExponent, Globalization.CultureInfo.InvariantCulture), Convert.ToDecimal(value, Globalization.CultureInfo.InvariantCulture)).ToString(Globalization.CultureInfo.InvariantCulture)

        Return SqlTools.ToSafeUnicodeString(value.ToString())
    End Function

    ''' <summary>
    ''' Int32 values are returned as they are. Other values are parsed from their ToString in the
    ''' current culture, so a Long 250 becomes 250. Unparseable or Nothing input, such as "max",
    ''' gives 0, which the constructor then treats as out of range.
    ''' </summary>
    Private Function ObjectToInteger(obj As Object) As Int32
        Dim parsedValue As Int32

        If obj IsNot Nothing Then
            If TypeOf obj Is Int32 Then
                Return DirectCast(obj, Int32)
            ElseIf Int32.TryParse(obj.ToString(), parsedValue) Then
                Return parsedValue
            End If
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Looks up a localized string in the Types resource file. ResourceManager returns Nothing when
    ''' the key is absent.
    ''' </summary>
    Private Function __(resourceName As String) As String
        Return Resources.Types.ResourceManager.GetString(resourceName)
    End Function

    ''' <summary>
    ''' Named, ready-made instances built through the same constructor, so their parameters are
    ''' validated the same way.
    ''' </summary>
    Public NotInheritable Class Presets
        Public Shared ReadOnly Email As InternalType = New InternalType("textsimple", 254)
        Public Shared ReadOnly Url As InternalType = New InternalType("text", 2083)

        ''' <summary>
        ''' Each unit string must match UNIT_REGEX, so all of these pass as written. A unit label
        ''' shown to users comes from the DurationUnit_ resource key built in GetUserLabel.
        ''' </summary>
        Public Shared ReadOnly Nanoseconds As InternalType = New InternalType("duration", "nanoseconds")
        Public Shared ReadOnly Milliseconds As InternalType = New InternalType("duration", "milliseconds")
        Public Shared ReadOnly Seconds As InternalType = New InternalType("duration", "seconds")
        Public Shared ReadOnly Minutes As InternalType = New InternalType("duration", "minutes")
        Public Shared ReadOnly Hours As InternalType = New InternalType("duration", "hours")
        Public Shared ReadOnly Days As InternalType = New InternalType("duration", "days")
    End Class
End Class
