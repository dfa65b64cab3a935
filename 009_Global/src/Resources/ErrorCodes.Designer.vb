Namespace Resources
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()> _
    Public Class ErrorCodes

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend Sub New()
            MyBase.New()
        End Sub

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Public Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Global.ErrorCodes", GetType(ErrorCodes).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Public Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Public Shared ReadOnly Property ErrorCode0000() As String
            Get
                Return ResourceManager.GetString("ErrorCode0000", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0001() As String
            Get
                Return ResourceManager.GetString("ErrorCode0001", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0002() As String
            Get
                Return ResourceManager.GetString("ErrorCode0002", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0004() As String
            Get
                Return ResourceManager.GetString("ErrorCode0004", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0005() As String
            Get
                Return ResourceManager.GetString("ErrorCode0005", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0010() As String
            Get
                Return ResourceManager.GetString("ErrorCode0010", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0011() As String
            Get
                Return ResourceManager.GetString("ErrorCode0011", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0012() As String
            Get
                Return ResourceManager.GetString("ErrorCode0012", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0013() As String
            Get
                Return ResourceManager.GetString("ErrorCode0013", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0014() As String
            Get
                Return ResourceManager.GetString("ErrorCode0014", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0015() As String
            Get
                Return ResourceManager.GetString("ErrorCode0015", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0016() As String
            Get
                Return ResourceManager.GetString("ErrorCode0016", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0017() As String
            Get
                Return ResourceManager.GetString("ErrorCode0017", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0018() As String
            Get
                Return ResourceManager.GetString("ErrorCode0018", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0019() As String
            Get
                Return ResourceManager.GetString("ErrorCode0019", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0020() As String
            Get
                Return ResourceManager.GetString("ErrorCode0020", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0021() As String
            Get
                Return ResourceManager.GetString("ErrorCode0021", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0022() As String
            Get
                Return ResourceManager.GetString("ErrorCode0022", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0023() As String
            Get
                Return ResourceManager.GetString("ErrorCode0023", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0025() As String
            Get
                Return ResourceManager.GetString("ErrorCode0025", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0026() As String
            Get
                Return ResourceManager.GetString("ErrorCode0026", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0027() As String
            Get
                Return ResourceManager.GetString("ErrorCode0027", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0100() As String
            Get
                Return ResourceManager.GetString("ErrorCode0100", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0101() As String
            Get
                Return ResourceManager.GetString("ErrorCode0101", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0102() As String
            Get
                Return ResourceManager.GetString("ErrorCode0102", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0103() As String
            Get
                Return ResourceManager.GetString("ErrorCode0103", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0104() As String
            Get
                Return ResourceManager.GetString("ErrorCode0104", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0105() As String
            Get
                Return ResourceManager.GetString("ErrorCode0105", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0106() As String
            Get
                Return ResourceManager.GetString("ErrorCode0106", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0107() As String
            Get
                Return ResourceManager.GetString("ErrorCode0107", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0108() As String
            Get
                Return ResourceManager.GetString("ErrorCode0108", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0109() As String
            Get
                Return ResourceManager.GetString("ErrorCode0109", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0110() As String
            Get
                Return ResourceManager.GetString("ErrorCode0110", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0111() As String
            Get
                Return ResourceManager.GetString("ErrorCode0111", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0112() As String
            Get
                Return ResourceManager.GetString("ErrorCode0112", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0113() As String
            Get
                Return ResourceManager.GetString("ErrorCode0113", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0114() As String
            Get
                Return ResourceManager.GetString("ErrorCode0114", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0115() As String
            Get
                Return ResourceManager.GetString("ErrorCode0115", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0116() As String
            Get
                Return ResourceManager.GetString("ErrorCode0116", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0117() As String
            Get
                Return ResourceManager.GetString("ErrorCode0117", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0118() As String
            Get
                Return ResourceManager.GetString("ErrorCode0118", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0119() As String
            Get
                Return ResourceManager.GetString("ErrorCode0119", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0120() As String
            Get
                Return ResourceManager.GetString("ErrorCode0120", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0121() As String
            Get
                Return ResourceManager.GetString("ErrorCode0121", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0122() As String
            Get
                Return ResourceManager.GetString("ErrorCode0122", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0125() As String
            Get
                Return ResourceManager.GetString("ErrorCode0125", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0126() As String
            Get
                Return ResourceManager.GetString("ErrorCode0126", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0200() As String
            Get
                Return ResourceManager.GetString("ErrorCode0200", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0201() As String
            Get
                Return ResourceManager.GetString("ErrorCode0201", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0202() As String
            Get
                Return ResourceManager.GetString("ErrorCode0202", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0203() As String
            Get
                Return ResourceManager.GetString("ErrorCode0203", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0204() As String
            Get
                Return ResourceManager.GetString("ErrorCode0204", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0205() As String
            Get
                Return ResourceManager.GetString("ErrorCode0205", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0206() As String
            Get
                Return ResourceManager.GetString("ErrorCode0206", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0207() As String
            Get
                Return ResourceManager.GetString("ErrorCode0207", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0208() As String
            Get
                Return ResourceManager.GetString("ErrorCode0208", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0209() As String
            Get
                Return ResourceManager.GetString("ErrorCode0209", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0210() As String
            Get
                Return ResourceManager.GetString("ErrorCode0210", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0211() As String
            Get
                Return ResourceManager.GetString("ErrorCode0211", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0212() As String
            Get
                Return ResourceManager.GetString("ErrorCode0212", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0213() As String
            Get
                Return ResourceManager.GetString("ErrorCode0213", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0214() As String
            Get
                Return ResourceManager.GetString("ErrorCode0214", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0215() As String
            Get
                Return ResourceManager.GetString("ErrorCode0215", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0216() As String
            Get
                Return ResourceManager.GetString("ErrorCode0216", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0217() As String
            Get
                Return ResourceManager.GetString("ErrorCode0217", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0218() As String
            Get
                Return ResourceManager.GetString("ErrorCode0218", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0219() As String
            Get
                Return ResourceManager.GetString("ErrorCode0219", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0220() As String
            Get
                Return ResourceManager.GetString("ErrorCode0220", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0221() As String
            Get
                Return ResourceManager.GetString("ErrorCode0221", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0222() As String
            Get
                Return ResourceManager.GetString("ErrorCode0222", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0223() As String
            Get
                Return ResourceManager.GetString("ErrorCode0223", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0224() As String
            Get
                Return ResourceManager.GetString("ErrorCode0224", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0225() As String
            Get
                Return ResourceManager.GetString("ErrorCode0225", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0226() As String
            Get
                Return ResourceManager.GetString("ErrorCode0226", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0227() As String
            Get
                Return ResourceManager.GetString("ErrorCode0227", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0228() As String
            Get
                Return ResourceManager.GetString("ErrorCode0228", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0229() As String
            Get
                Return ResourceManager.GetString("ErrorCode0229", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0230() As String
            Get
                Return ResourceManager.GetString("ErrorCode0230", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0231() As String
            Get
                Return ResourceManager.GetString("ErrorCode0231", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0232() As String
            Get
                Return ResourceManager.GetString("ErrorCode0232", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0233() As String
            Get
                Return ResourceManager.GetString("ErrorCode0233", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0234() As String
            Get
                Return ResourceManager.GetString("ErrorCode0234", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0236() As String
            Get
                Return ResourceManager.GetString("ErrorCode0236", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0237() As String
            Get
                Return ResourceManager.GetString("ErrorCode0237", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0238() As String
            Get
                Return ResourceManager.GetString("ErrorCode0238", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0239() As String
            Get
                Return ResourceManager.GetString("ErrorCode0239", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0240() As String
            Get
                Return ResourceManager.GetString("ErrorCode0240", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0241() As String
            Get
                Return ResourceManager.GetString("ErrorCode0241", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0242() As String
            Get
                Return ResourceManager.GetString("ErrorCode0242", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0243() As String
            Get
                Return ResourceManager.GetString("ErrorCode0243", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0244() As String
            Get
                Return ResourceManager.GetString("ErrorCode0244", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0245() As String
            Get
                Return ResourceManager.GetString("ErrorCode0245", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0246() As String
            Get
                Return ResourceManager.GetString("ErrorCode0246", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0247() As String
            Get
                Return ResourceManager.GetString("ErrorCode0247", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0248() As String
            Get
                Return ResourceManager.GetString("ErrorCode0248", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0249() As String
            Get
                Return ResourceManager.GetString("ErrorCode0249", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0250() As String
            Get
                Return ResourceManager.GetString("ErrorCode0250", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0251() As String
            Get
                Return ResourceManager.GetString("ErrorCode0251", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0252() As String
            Get
                Return ResourceManager.GetString("ErrorCode0252", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0253() As String
            Get
                Return ResourceManager.GetString("ErrorCode0253", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0254() As String
            Get
                Return ResourceManager.GetString("ErrorCode0254", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0255() As String
            Get
                Return ResourceManager.GetString("ErrorCode0255", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0256() As String
            Get
                Return ResourceManager.GetString("ErrorCode0256", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0257() As String
            Get
                Return ResourceManager.GetString("ErrorCode0257", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0258() As String
            Get
                Return ResourceManager.GetString("ErrorCode0258", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0261() As String
            Get
                Return ResourceManager.GetString("ErrorCode0261", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0262() As String
            Get
                Return ResourceManager.GetString("ErrorCode0262", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0264() As String
            Get
                Return ResourceManager.GetString("ErrorCode0264", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0265() As String
            Get
                Return ResourceManager.GetString("ErrorCode0265", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0266() As String
            Get
                Return ResourceManager.GetString("ErrorCode0266", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0268() As String
            Get
                Return ResourceManager.GetString("ErrorCode0268", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0269() As String
            Get
                Return ResourceManager.GetString("ErrorCode0269", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0271() As String
            Get
                Return ResourceManager.GetString("ErrorCode0271", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0272() As String
            Get
                Return ResourceManager.GetString("ErrorCode0272", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0273() As String
            Get
                Return ResourceManager.GetString("ErrorCode0273", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0276() As String
            Get
                Return ResourceManager.GetString("ErrorCode0276", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0277() As String
            Get
                Return ResourceManager.GetString("ErrorCode0277", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0278() As String
            Get
                Return ResourceManager.GetString("ErrorCode0278", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0279() As String
            Get
                Return ResourceManager.GetString("ErrorCode0279", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0280() As String
            Get
                Return ResourceManager.GetString("ErrorCode0280", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0282() As String
            Get
                Return ResourceManager.GetString("ErrorCode0282", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0283() As String
            Get
                Return ResourceManager.GetString("ErrorCode0283", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0284() As String
            Get
                Return ResourceManager.GetString("ErrorCode0284", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0285() As String
            Get
                Return ResourceManager.GetString("ErrorCode0285", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0286() As String
            Get
                Return ResourceManager.GetString("ErrorCode0286", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0287() As String
            Get
                Return ResourceManager.GetString("ErrorCode0287", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0288() As String
            Get
                Return ResourceManager.GetString("ErrorCode0288", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0289() As String
            Get
                Return ResourceManager.GetString("ErrorCode0289", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0400() As String
            Get
                Return ResourceManager.GetString("ErrorCode0400", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0401() As String
            Get
                Return ResourceManager.GetString("ErrorCode0401", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0402() As String
            Get
                Return ResourceManager.GetString("ErrorCode0402", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0403() As String
            Get
                Return ResourceManager.GetString("ErrorCode0403", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0404() As String
            Get
                Return ResourceManager.GetString("ErrorCode0404", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0405() As String
            Get
                Return ResourceManager.GetString("ErrorCode0405", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0406() As String
            Get
                Return ResourceManager.GetString("ErrorCode0406", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0407() As String
            Get
                Return ResourceManager.GetString("ErrorCode0407", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0408() As String
            Get
                Return ResourceManager.GetString("ErrorCode0408", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0409() As String
            Get
                Return ResourceManager.GetString("ErrorCode0409", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0410() As String
            Get
                Return ResourceManager.GetString("ErrorCode0410", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0411() As String
            Get
                Return ResourceManager.GetString("ErrorCode0411", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0412() As String
            Get
                Return ResourceManager.GetString("ErrorCode0412", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0413() As String
            Get
                Return ResourceManager.GetString("ErrorCode0413", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0414() As String
            Get
                Return ResourceManager.GetString("ErrorCode0414", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0415() As String
            Get
                Return ResourceManager.GetString("ErrorCode0415", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0416() As String
            Get
                Return ResourceManager.GetString("ErrorCode0416", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0417() As String
            Get
                Return ResourceManager.GetString("ErrorCode0417", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0418() As String
            Get
                Return ResourceManager.GetString("ErrorCode0418", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0419() As String
            Get
                Return ResourceManager.GetString("ErrorCode0419", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0420() As String
            Get
                Return ResourceManager.GetString("ErrorCode0420", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0421() As String
            Get
                Return ResourceManager.GetString("ErrorCode0421", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0422() As String
            Get
                Return ResourceManager.GetString("ErrorCode0422", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0423() As String
            Get
                Return ResourceManager.GetString("ErrorCode0423", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0424() As String
            Get
                Return ResourceManager.GetString("ErrorCode0424", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0425() As String
            Get
                Return ResourceManager.GetString("ErrorCode0425", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0426() As String
            Get
                Return ResourceManager.GetString("ErrorCode0426", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0427() As String
            Get
                Return ResourceManager.GetString("ErrorCode0427", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0428() As String
            Get
                Return ResourceManager.GetString("ErrorCode0428", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0429() As String
            Get
                Return ResourceManager.GetString("ErrorCode0429", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0430() As String
            Get
                Return ResourceManager.GetString("ErrorCode0430", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0431() As String
            Get
                Return ResourceManager.GetString("ErrorCode0431", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0432() As String
            Get
                Return ResourceManager.GetString("ErrorCode0432", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0433() As String
            Get
                Return ResourceManager.GetString("ErrorCode0433", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0436() As String
            Get
                Return ResourceManager.GetString("ErrorCode0436", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0437() As String
            Get
                Return ResourceManager.GetString("ErrorCode0437", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0440() As String
            Get
                Return ResourceManager.GetString("ErrorCode0440", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0441() As String
            Get
                Return ResourceManager.GetString("ErrorCode0441", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0442() As String
            Get
                Return ResourceManager.GetString("ErrorCode0442", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0443() As String
            Get
                Return ResourceManager.GetString("ErrorCode0443", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0500() As String
            Get
                Return ResourceManager.GetString("ErrorCode0500", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0501() As String
            Get
                Return ResourceManager.GetString("ErrorCode0501", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0550() As String
            Get
                Return ResourceManager.GetString("ErrorCode0550", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0551() As String
            Get
                Return ResourceManager.GetString("ErrorCode0551", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0552() As String
            Get
                Return ResourceManager.GetString("ErrorCode0552", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0553() As String
            Get
                Return ResourceManager.GetString("ErrorCode0553", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0700() As String
            Get
                Return ResourceManager.GetString("ErrorCode0700", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0701() As String
            Get
                Return ResourceManager.GetString("ErrorCode0701", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0702() As String
            Get
                Return ResourceManager.GetString("ErrorCode0702", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0704() As String
            Get
                Return ResourceManager.GetString("ErrorCode0704", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0705() As String
            Get
                Return ResourceManager.GetString("ErrorCode0705", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0706() As String
            Get
                Return ResourceManager.GetString("ErrorCode0706", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0710() As String
            Get
                Return ResourceManager.GetString("ErrorCode0710", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0711() As String
            Get
                Return ResourceManager.GetString("ErrorCode0711", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0712() As String
            Get
                Return ResourceManager.GetString("ErrorCode0712", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0720() As String
            Get
                Return ResourceManager.GetString("ErrorCode0720", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0730() As String
            Get
                Return ResourceManager.GetString("ErrorCode0730", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0731() As String
            Get
                Return ResourceManager.GetString("ErrorCode0731", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0732() As String
            Get
                Return ResourceManager.GetString("ErrorCode0732", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0733() As String
            Get
                Return ResourceManager.GetString("ErrorCode0733", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0734() As String
            Get
                Return ResourceManager.GetString("ErrorCode0734", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0735() As String
            Get
                Return ResourceManager.GetString("ErrorCode0735", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0736() As String
            Get
                Return ResourceManager.GetString("ErrorCode0736", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0737() As String
            Get
                Return ResourceManager.GetString("ErrorCode0737", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0738() As String
            Get
                Return ResourceManager.GetString("ErrorCode0738", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0740() As String
            Get
                Return ResourceManager.GetString("ErrorCode0740", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0741() As String
            Get
                Return ResourceManager.GetString("ErrorCode0741", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0742() As String
            Get
                Return ResourceManager.GetString("ErrorCode0742", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0743() As String
            Get
                Return ResourceManager.GetString("ErrorCode0743", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0750() As String
            Get
                Return ResourceManager.GetString("ErrorCode0750", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0751() As String
            Get
                Return ResourceManager.GetString("ErrorCode0751", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0752() As String
            Get
                Return ResourceManager.GetString("ErrorCode0752", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0753() As String
            Get
                Return ResourceManager.GetString("ErrorCode0753", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0754() As String
            Get
                Return ResourceManager.GetString("ErrorCode0754", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0755() As String
            Get
                Return ResourceManager.GetString("ErrorCode0755", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0756() As String
            Get
                Return ResourceManager.GetString("ErrorCode0756", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0757() As String
            Get
                Return ResourceManager.GetString("ErrorCode0757", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0758() As String
            Get
                Return ResourceManager.GetString("ErrorCode0758", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0759() As String
            Get
                Return ResourceManager.GetString("ErrorCode0759", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0760() As String
            Get
                Return ResourceManager.GetString("ErrorCode0760", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0770() As String
            Get
                Return ResourceManager.GetString("ErrorCode0770", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0771() As String
            Get
                Return ResourceManager.GetString("ErrorCode0771", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0772() As String
            Get
                Return ResourceManager.GetString("ErrorCode0772", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0773() As String
            Get
                Return ResourceManager.GetString("ErrorCode0773", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0774() As String
            Get
                Return ResourceManager.GetString("ErrorCode0774", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0775() As String
            Get
                Return ResourceManager.GetString("ErrorCode0775", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0776() As String
            Get
                Return ResourceManager.GetString("ErrorCode0776", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0780() As String
            Get
                Return ResourceManager.GetString("ErrorCode0780", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0790() As String
            Get
                Return ResourceManager.GetString("ErrorCode0790", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0801() As String
            Get
                Return ResourceManager.GetString("ErrorCode0801", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0802() As String
            Get
                Return ResourceManager.GetString("ErrorCode0802", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0803() As String
            Get
                Return ResourceManager.GetString("ErrorCode0803", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0804() As String
            Get
                Return ResourceManager.GetString("ErrorCode0804", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0805() As String
            Get
                Return ResourceManager.GetString("ErrorCode0805", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0806() As String
            Get
                Return ResourceManager.GetString("ErrorCode0806", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0807() As String
            Get
                Return ResourceManager.GetString("ErrorCode0807", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0808() As String
            Get
                Return ResourceManager.GetString("ErrorCode0808", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0809() As String
            Get
                Return ResourceManager.GetString("ErrorCode0809", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0810() As String
            Get
                Return ResourceManager.GetString("ErrorCode0810", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0811() As String
            Get
                Return ResourceManager.GetString("ErrorCode0811", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0812() As String
            Get
                Return ResourceManager.GetString("ErrorCode0812", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0813() As String
            Get
                Return ResourceManager.GetString("ErrorCode0813", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0814() As String
            Get
                Return ResourceManager.GetString("ErrorCode0814", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0815() As String
            Get
                Return ResourceManager.GetString("ErrorCode0815", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0816() As String
            Get
                Return ResourceManager.GetString("ErrorCode0816", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0818() As String
            Get
                Return ResourceManager.GetString("ErrorCode0818", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0819() As String
            Get
                Return ResourceManager.GetString("ErrorCode0819", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0820() As String
            Get
                Return ResourceManager.GetString("ErrorCode0820", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0821() As String
            Get
                Return ResourceManager.GetString("ErrorCode0821", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode0900() As String
            Get
                Return ResourceManager.GetString("ErrorCode0900", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode1000() As String
            Get
                Return ResourceManager.GetString("ErrorCode1000", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode1001() As String
            Get
                Return ResourceManager.GetString("ErrorCode1001", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode1002() As String
            Get
                Return ResourceManager.GetString("ErrorCode1002", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode1003() As String
            Get
                Return ResourceManager.GetString("ErrorCode1003", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode1004() As String
            Get
                Return ResourceManager.GetString("ErrorCode1004", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode1005() As String
            Get
                Return ResourceManager.GetString("ErrorCode1005", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode1006() As String
            Get
                Return ResourceManager.GetString("ErrorCode1006", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode1007() As String
            Get
                Return ResourceManager.GetString("ErrorCode1007", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode1008() As String
            Get
                Return ResourceManager.GetString("ErrorCode1008", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode1009() As String
            Get
                Return ResourceManager.GetString("ErrorCode1009", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode1010() As String
            Get
                Return ResourceManager.GetString("ErrorCode1010", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode1011() As String
            Get
                Return ResourceManager.GetString("ErrorCode1011", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode1012() As String
            Get
                Return ResourceManager.GetString("ErrorCode1012", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode1200() As String
            Get
                Return ResourceManager.GetString("ErrorCode1200", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode1201() As String
            Get
                Return ResourceManager.GetString("ErrorCode1201", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode1202() As String
            Get
                Return ResourceManager.GetString("ErrorCode1202", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode1203() As String
            Get
                Return ResourceManager.GetString("ErrorCode1203", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode1204() As String
            Get
                Return ResourceManager.GetString("ErrorCode1204", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode1205() As String
            Get
                Return ResourceManager.GetString("ErrorCode1205", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode1206() As String
            Get
                Return ResourceManager.GetString("ErrorCode1206", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode1301() As String
            Get
                Return ResourceManager.GetString("ErrorCode1301", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode1302() As String
            Get
                Return ResourceManager.GetString("ErrorCode1302", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode1303() As String
            Get
                Return ResourceManager.GetString("ErrorCode1303", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode1304() As String
            Get
                Return ResourceManager.GetString("ErrorCode1304", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode2000() As String
            Get
                Return ResourceManager.GetString("ErrorCode2000", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode2001() As String
            Get
                Return ResourceManager.GetString("ErrorCode2001", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode2002() As String
            Get
                Return ResourceManager.GetString("ErrorCode2002", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode2003() As String
            Get
                Return ResourceManager.GetString("ErrorCode2003", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode2100() As String
            Get
                Return ResourceManager.GetString("ErrorCode2100", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode2101() As String
            Get
                Return ResourceManager.GetString("ErrorCode2101", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode2102() As String
            Get
                Return ResourceManager.GetString("ErrorCode2102", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode2104() As String
            Get
                Return ResourceManager.GetString("ErrorCode2104", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode2202() As String
            Get
                Return ResourceManager.GetString("ErrorCode2202", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode2203() As String
            Get
                Return ResourceManager.GetString("ErrorCode2203", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode2204() As String
            Get
                Return ResourceManager.GetString("ErrorCode2204", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode2205() As String
            Get
                Return ResourceManager.GetString("ErrorCode2205", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode2206() As String
            Get
                Return ResourceManager.GetString("ErrorCode2206", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode2207() As String
            Get
                Return ResourceManager.GetString("ErrorCode2207", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode2208() As String
            Get
                Return ResourceManager.GetString("ErrorCode2208", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode2209() As String
            Get
                Return ResourceManager.GetString("ErrorCode2209", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode2300() As String
            Get
                Return ResourceManager.GetString("ErrorCode2300", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode2301() As String
            Get
                Return ResourceManager.GetString("ErrorCode2301", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode2302() As String
            Get
                Return ResourceManager.GetString("ErrorCode2302", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode2303() As String
            Get
                Return ResourceManager.GetString("ErrorCode2303", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode2400() As String
            Get
                Return ResourceManager.GetString("ErrorCode2400", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode2401() As String
            Get
                Return ResourceManager.GetString("ErrorCode2401", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode2402() As String
            Get
                Return ResourceManager.GetString("ErrorCode2402", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode2403() As String
            Get
                Return ResourceManager.GetString("ErrorCode2403", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode2500() As String
            Get
                Return ResourceManager.GetString("ErrorCode2500", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode2501() As String
            Get
                Return ResourceManager.GetString("ErrorCode2501", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode2502() As String
            Get
                Return ResourceManager.GetString("ErrorCode2502", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorCode2530() As String
            Get
                Return ResourceManager.GetString("ErrorCode2530", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
