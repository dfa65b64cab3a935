' Serializable contracts for a single sign-on exchange. SingleSignOnInfo carries the directory
' location, the credentials and the names of the directory attributes to read, and
' SingleSignOnResult carries the outcome and the values read. ClientRequestInfo describes the
' caller's browser and device on both sides. The two SSOUserParameter types pair attribute names
' with parameter names on the request, then parameter names with values on the result.
Imports System.Runtime.Serialization

<DataContract()>
Public Class SingleSignOnInfo
	<DataMember()> Public LDAPPath As String
	<DataMember()> Public Domain As String
	<DataMember()> Public Username As String
	<DataMember()> Public Password As String
	<DataMember()> Public AttributeEmail As String
	<DataMember()> Public AttributeFirstName As String
	<DataMember()> Public AttributeLastName As String
	<DataMember()> Public AttributeTeamName As String
	<DataMember()> Public AttributeLogon As String
	''' <summary>
	''' Initializers here run only for objects created with New; DataContractSerializer does not run
	''' them when reading, so a message without this member leaves it Nothing.
	''' </summary>
	<DataMember()> Public AttributeUserParameters As New List(Of SSOUserParameterAttributeDefinition)
	<DataMember()> Public AttributeCanSignIn As String
	<DataMember()> Public LoginHubConnectionId As String
	<DataMember()> Public CompanyDomain As String
	<DataMember()> Public ClientRequestInfo As New ClientRequestInfo
	<DataMember()> Public ApplicationCode As String
	<DataMember()> Public AuthenticatorPINCode As String
	<DataMember()> Public AuthenticatorRecoveryCode As String
End Class

<DataContract()>
Public Class SingleSignOnResult
	<DataMember()> Public IsAuthenticated As Boolean
	<DataMember()> Public ErrorMessage As String
	<DataMember()> Public ErrorIsUnknown As Boolean
	<DataMember()> Public FirstName As String
	<DataMember()> Public LastName As String
	<DataMember()> Public Email As String
	''' <summary>
	''' Carried as text rather than a Boolean, like the attribute named by AttributeCanSignIn.
	''' </summary>
	<DataMember()> Public CanSignIn As String
	<DataMember()> Public TeamName As String
	<DataMember()> Public UserParameters As New List(Of SSOUserParameterAttributeValue)
	<DataMember()> Public CompanyDomain As String
	''' <summary>
	''' Unlike the request's field, this one has no initializer, so it stays Nothing until assigned.
	''' </summary>
	<DataMember()> Public ClientRequestInfo As ClientRequestInfo
	<DataMember()> Public ApplicationCode As String
	<DataMember()> Public AuthenticatorPINCode As String
	<DataMember()> Public AuthenticatorRecoveryCode As String
	''' <summary>
	''' Nests the complete request object, with all of its members, inside the serialized result.
	''' </summary>
	<DataMember()> Public OriginalSingleSignOnInfo As SingleSignOnInfo
End Class

<DataContract()>
Public Class ClientRequestInfo
	<DataMember()> Public Browser As String
	<DataMember()> Public BrowserCultureCode As String
	<DataMember()> Public BrowserSupportsCallback As Boolean?
	<DataMember()> Public BrowserSupportsXmlHttp As Boolean?
	<DataMember()> Public BrowserVersion As String
	<DataMember()> Public Device As String
	<DataMember()> Public IP4 As String
	<DataMember()> Public IP6 As String
	<DataMember()> Public OperatingSystem As String
	<DataMember()> Public OperatingSystemVersion As String
	<DataMember()> Public UserAgent As String
	<DataMember()> Public ScreenSize As String
End Class


<DataContract()>
Public Class SSOUserParameterAttributeDefinition
	<DataMember()> Public AttributeName As String
	<DataMember()> Public ParameterName As String
End Class

<DataContract()>
Public Class SSOUserParameterAttributeValue
	<DataMember()> Public ParameterName As String
	<DataMember()> Public ParameterValue As String
End Class
