Option Strict On
Option Explicit On


Namespace Resources
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0"),  _
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
Public Class Types
    
    Private Shared resourceMan As Global.System.Resources.ResourceManager
    
    Private Shared resourceCulture As Global.System.Globalization.CultureInfo
    
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
    Friend Sub New()
        MyBase.New
    End Sub
    
    '<summary>
    '  Returns the cached ResourceManager instance used by this class.
    '</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Public Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
        Get
            If Object.ReferenceEquals(resourceMan, Nothing) Then
                Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Global.Types", GetType(Types).Assembly)
                resourceMan = temp
            End If
            Return resourceMan
        End Get
    End Property
    
    '<summary>
    '  Overrides the current thread's CurrentUICulture property for all
    '  resource lookups using this strongly typed resource class.
    '</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Public Shared Property Culture() As Global.System.Globalization.CultureInfo
        Get
            Return resourceCulture
        End Get
        Set
            resourceCulture = value
        End Set
    End Property
    
    Public Shared ReadOnly Property DurationUnit_days() As String
        Get
            Return ResourceManager.GetString("DurationUnit_days", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property DurationUnit_hours() As String
        Get
            Return ResourceManager.GetString("DurationUnit_hours", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property DurationUnit_milliseconds() As String
        Get
            Return ResourceManager.GetString("DurationUnit_milliseconds", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property DurationUnit_minutes() As String
        Get
            Return ResourceManager.GetString("DurationUnit_minutes", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property DurationUnit_months() As String
        Get
            Return ResourceManager.GetString("DurationUnit_months", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property DurationUnit_nanoseconds() As String
        Get
            Return ResourceManager.GetString("DurationUnit_nanoseconds", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property DurationUnit_seconds() As String
        Get
            Return ResourceManager.GetString("DurationUnit_seconds", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property DurationUnit_weeks() As String
        Get
            Return ResourceManager.GetString("DurationUnit_weeks", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property DurationUnit_years() As String
        Get
            Return ResourceManager.GetString("DurationUnit_years", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property InternalType_bit() As String
        Get
            Return ResourceManager.GetString("InternalType_bit", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property InternalType_byte() As String
        Get
            Return ResourceManager.GetString("InternalType_byte", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property InternalType_date() As String
        Get
            Return ResourceManager.GetString("InternalType_date", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property InternalType_datetime() As String
        Get
            Return ResourceManager.GetString("InternalType_datetime", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property InternalType_datetime_old() As String
        Get
            Return ResourceManager.GetString("InternalType_datetime_old", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property InternalType_datetimeoffset() As String
        Get
            Return ResourceManager.GetString("InternalType_datetimeoffset", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property InternalType_datetimesmall() As String
        Get
            Return ResourceManager.GetString("InternalType_datetimesmall", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property InternalType_decimalstrict() As String
        Get
            Return ResourceManager.GetString("InternalType_decimalstrict", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property InternalType_double() As String
        Get
            Return ResourceManager.GetString("InternalType_double", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property InternalType_duration() As String
        Get
            Return ResourceManager.GetString("InternalType_duration", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property InternalType_guid() As String
        Get
            Return ResourceManager.GetString("InternalType_guid", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property InternalType_id() As String
        Get
            Return ResourceManager.GetString("InternalType_id", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property InternalType_int16() As String
        Get
            Return ResourceManager.GetString("InternalType_int16", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property InternalType_int32() As String
        Get
            Return ResourceManager.GetString("InternalType_int32", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property InternalType_int64() As String
        Get
            Return ResourceManager.GetString("InternalType_int64", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property InternalType_money() As String
        Get
            Return ResourceManager.GetString("InternalType_money", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property InternalType_moneysmall() As String
        Get
            Return ResourceManager.GetString("InternalType_moneysmall", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property InternalType_percentage() As String
        Get
            Return ResourceManager.GetString("InternalType_percentage", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property InternalType_single() As String
        Get
            Return ResourceManager.GetString("InternalType_single", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property InternalType_text() As String
        Get
            Return ResourceManager.GetString("InternalType_text", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property InternalType_textsimple() As String
        Get
            Return ResourceManager.GetString("InternalType_textsimple", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property InternalType_time() As String
        Get
            Return ResourceManager.GetString("InternalType_time", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property InternalType_varbinary() As String
        Get
            Return ResourceManager.GetString("InternalType_varbinary", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property InternalTypeDescription_text() As String
        Get
            Return ResourceManager.GetString("InternalTypeDescription_text", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property InternalTypeDescription_text_max() As String
        Get
            Return ResourceManager.GetString("InternalTypeDescription_text_max", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property InternalTypeDescription_text_new() As String
        Get
            Return ResourceManager.GetString("InternalTypeDescription_text_new", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property InternalTypeDescription_textsimple() As String
        Get
            Return ResourceManager.GetString("InternalTypeDescription_textsimple", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property InternalTypeDescription_textsimple_max() As String
        Get
            Return ResourceManager.GetString("InternalTypeDescription_textsimple_max", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property InternalTypeDescription_textsimple_new() As String
        Get
            Return ResourceManager.GetString("InternalTypeDescription_textsimple_new", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property StandardUserDataType_duration() As String
        Get
            Return ResourceManager.GetString("StandardUserDataType_duration", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property StandardUserDataType_integer() As String
        Get
            Return ResourceManager.GetString("StandardUserDataType_integer", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property StandardUserDataType_money() As String
        Get
            Return ResourceManager.GetString("StandardUserDataType_money", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property StandardUserDataType_text() As String
        Get
            Return ResourceManager.GetString("StandardUserDataType_text", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property StandardUserDataType_text_max() As String
        Get
            Return ResourceManager.GetString("StandardUserDataType_text_max", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property StandardUserDataType_textsimple() As String
        Get
            Return ResourceManager.GetString("StandardUserDataType_textsimple", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property StandardUserDataType_textsimple_max() As String
        Get
            Return ResourceManager.GetString("StandardUserDataType_textsimple_max", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property UserDataType_boolean() As String
        Get
            Return ResourceManager.GetString("UserDataType_boolean", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property UserDataType_checkbox() As String
        Get
            Return ResourceManager.GetString("UserDataType_checkbox", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property UserDataType_date() As String
        Get
            Return ResourceManager.GetString("UserDataType_date", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property UserDataType_datetime() As String
        Get
            Return ResourceManager.GetString("UserDataType_datetime", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property UserDataType_datetimeoffset() As String
        Get
            Return ResourceManager.GetString("UserDataType_datetimeoffset", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property UserDataType_dropdown() As String
        Get
            Return ResourceManager.GetString("UserDataType_dropdown", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property UserDataType_id() As String
        Get
            Return ResourceManager.GetString("UserDataType_id", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property UserDataType_integer() As String
        Get
            Return ResourceManager.GetString("UserDataType_integer", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property UserDataType_money() As String
        Get
            Return ResourceManager.GetString("UserDataType_money", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property UserDataType_number() As String
        Get
            Return ResourceManager.GetString("UserDataType_number", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property UserDataType_percentage() As String
        Get
            Return ResourceManager.GetString("UserDataType_percentage", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property UserDataType_text() As String
        Get
            Return ResourceManager.GetString("UserDataType_text", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property UserDataType_time() As String
        Get
            Return ResourceManager.GetString("UserDataType_time", resourceCulture)
        End Get
    End Property
End Class
End Namespace
