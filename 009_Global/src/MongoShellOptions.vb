Imports System.Web.Script.Serialization

''' <summary>
''' Option names kept as string constants without leading dashes, so callers can build or match
''' argument strings from one place.
''' </summary>
Public Structure MongoShellOptions
    ''' <summary>
    ''' Visual Basic requires a structure to declare at least one instance member, so this unused
    ''' field lets a type that holds only constants compile.
    ''' </summary>
    Private _reserved As Byte
    Public Const Shell As String = "shell"
    Public Const NoDB As String = "nodb"
    Public Const Norc As String = "norc"
    Public Const Quiet As String = "quiet"
    Public Const Port As String = "port"
    Public Const Host As String = "host"
    Public Const Eval As String = "eval"
    Public Const Username As String = "username"
    Public Const Password As String = "password"
    Public Const AWSIamSessionToken As String = "awsIamSessionToken"
    Public Const Help As String = "help"
    Public Const Version As String = "version"
    Public Const Verbose As String = "verbose"
    ''' <summary>
    ''' The value is plural while the constant name is singular.
    ''' </summary>
    Public Const NetworkMessageCompressor As String = "networkMessageCompressors"
    Public Const IPV6 As String = "ipv6"
    Public Const EnableJavaScriptJIT As String = "enableJavaScriptJIT"
    Public Const DisableJavaScriptJIT As String = "disableJavaScriptJIT"
    Public Const DisableJavaScriptProtection As String = "disableJavaScriptProtection"
    Public Const AuthenticationDatabase As String = "authenticationDatabase"
    Public Const AuthenticationMechanism As String = "authenticationMechanism"
    Public Const TLS As String = "tls"
    ''' <summary>
    ''' Each call builds a fresh list from an array literal, so changing the returned list does not
    ''' affect later calls. The last two entries are literals that must be kept in step with
    ''' TLSOptions by hand.
    ''' </summary>
    Public Shared Function NoValueOptions() As List(Of String)
        Return {Shell, NoDB, Norc, Quiet, Help, Version, Verbose, IPV6, EnableJavaScriptJIT, DisableJavaScriptJIT, DisableJavaScriptProtection, TLS, "tlsAllowInvalidHostnames", "tlsAllowInvalidCertificates"}.ToList()
    End Function
    ''' <summary>
    ''' Groups the TLS option names; every value starts with "tls".
    ''' </summary>
    Public Structure TLSOptions
        ''' <summary>
        ''' Present for the same instance-member requirement as the outer structure.
        ''' </summary>
        Private _reserved As Byte
        Public Const CertificateKeyFile As String = "tlsCertificateKeyFile"
        Public Const CertificateKeyFilePassword As String = "tlsCertificateKeyFilePassword"
        Public Const CAFile As String = "tlsCAFile"
        Public Const CRLFile As String = "tlsCRLFile"
        ''' <summary>
        ''' This value and AllowInvalidCertificates are repeated as literals in NoValueOptions, so
        ''' renaming either here does not update that list.
        ''' </summary>
        Public Const AllowInvalidHostnames As String = "tlsAllowInvalidHostnames"
        Public Const AllowInvalidCertificates As String = "tlsAllowInvalidCertificates"
        Public Const DisabledProtocols As String = "tlsDisabledProtocols"
    End Structure
End Structure
