' Authenticates a user against an LDAP directory: it binds with the supplied credentials, searches
' for the user by a configurable logon attribute and copies the configured attributes into a
' SingleSignOnResult. Errors raised inside the main block come back in the result rather than as
' exceptions. A CustomException, used for a failed bind, a failed search or a missing attribute,
' sets ErrorIsUnknown to False, and anything else sets it to True. EscapeLdapFilterValue protects
' the search filter built from the username.
Namespace DataLoaderServiceCore
Public Module SingleSignOn

  Public Function AuthenticateUser(pSingleSignOnInfo As SingleSignOnInfo) As SingleSignOnResult
    Dim result As SingleSignOnResult = New SingleSignOnResult()
    ' Request fields are copied into the result first, so a failed result carries them too.
    result.ApplicationCode = pSingleSignOnInfo.ApplicationCode
    result.CompanyDomain = pSingleSignOnInfo.CompanyDomain
    result.ClientRequestInfo = pSingleSignOnInfo.ClientRequestInfo
    result.AuthenticatorPINCode = pSingleSignOnInfo.AuthenticatorPINCode
    result.AuthenticatorRecoveryCode = pSingleSignOnInfo.AuthenticatorRecoveryCode
    Dim LDAPPath As String = pSingleSignOnInfo.LDAPPath

    If String.IsNullOrEmpty(LDAPPath) Then
      LDAPPath = "LDAP://" & pSingleSignOnInfo.Domain
    End If

    Try
      ' Mono makes a simple bind with the name as given: without a domain the username is the bind DN.
      Dim entry As New System.DirectoryServices.DirectoryEntry(
                    LDAPPath,
                    If(String.IsNullOrEmpty(pSingleSignOnInfo.Domain), pSingleSignOnInfo.Username, pSingleSignOnInfo.Domain & "\" & pSingleSignOnInfo.Username),
                    pSingleSignOnInfo.Password)

      entry.AuthenticationType = System.DirectoryServices.AuthenticationTypes.Secure

      If entry Is Nothing Then
        Throw New Exception("entry is null (New DirectoryEntry returned Nothing).")
      End If

      Try

        ' Refreshing the cache forces the bind with the given credentials (as reading NativeObject
        ' does, which Mono does not implement), so a bad password is reported here as a known error.
        entry.RefreshCache()
      Catch exNativeObject As Exception
        Throw New CustomException(exNativeObject.Message)
      End Try

      ' The searcher is rooted at the bound entry, so it searches under LDAPPath with the same
      ' credentials.
      Dim search As New System.DirectoryServices.DirectorySearcher(entry)

      If search Is Nothing Then
        Throw New Exception("search is null (New DirectorySearcher returned Nothing).")
      End If

      ' Only the username is escaped, since the attribute name comes from configuration. With
      ' AttributeLogon uid and username j(x), the filter is (uid=j\28x\29).
      search.Filter = "(" & pSingleSignOnInfo.AttributeLogon & "=" & EscapeLdapFilterValue(pSingleSignOnInfo.Username) & ")"

      ' Only the listed attributes are fetched, so every attribute read below must be added here.
      search.PropertiesToLoad.Add(pSingleSignOnInfo.AttributeFirstName)
      search.PropertiesToLoad.Add(pSingleSignOnInfo.AttributeLastName)
      search.PropertiesToLoad.Add(pSingleSignOnInfo.AttributeEmail)
      search.PropertiesToLoad.Add(pSingleSignOnInfo.AttributeCanSignIn)
      If Not String.IsNullOrEmpty(pSingleSignOnInfo.AttributeTeamName) Then
        search.PropertiesToLoad.Add(pSingleSignOnInfo.AttributeTeamName)
      End If

      If pSingleSignOnInfo.AttributeUserParameters IsNot Nothing Then
        For Each attributeUserParameter In pSingleSignOnInfo.AttributeUserParameters
          search.PropertiesToLoad.Add(attributeUserParameter.AttributeName)
        Next
      End If

      Dim searchResult As System.DirectoryServices.SearchResult

      Try
        ' FindOne returns the first match or Nothing, and search errors are turned into known
        ' errors.
        searchResult = search.FindOne
      Catch ex As Exception
        Throw New CustomException(ex.Message)
      End Try

      If searchResult Is Nothing Then
        Throw New CustomException("User not found.")
      End If

      ' Mandatory attributes are checked twice: here for having no value at all, and below for a
      ' first value that is empty.
      If searchResult.Properties(pSingleSignOnInfo.AttributeFirstName).Count = 0 Then
        Throw New CustomException("Missing mandatory attribute defining first name: " & pSingleSignOnInfo.AttributeFirstName & ".")
      End If

      If searchResult.Properties(pSingleSignOnInfo.AttributeLastName).Count = 0 Then
        Throw New CustomException("Missing mandatory attribute defining last name: " & pSingleSignOnInfo.AttributeLastName & ".")
      End If

      If searchResult.Properties(pSingleSignOnInfo.AttributeEmail).Count = 0 Then
        Throw New CustomException("Missing mandatory attribute defining email: " & pSingleSignOnInfo.AttributeEmail & ".")
      End If

      ' A multi-valued attribute contributes only its first value.
      result.FirstName = CType(searchResult.Properties(pSingleSignOnInfo.AttributeFirstName)(0), String)
      result.LastName = CType(searchResult.Properties(pSingleSignOnInfo.AttributeLastName)(0), String)
      result.Email = CType(searchResult.Properties(pSingleSignOnInfo.AttributeEmail)(0), String)

      If String.IsNullOrEmpty(result.FirstName) Then
        Throw New CustomException("Mandatory attribute " & pSingleSignOnInfo.AttributeFirstName & " defining first name cannot be blank.")
      End If

      If String.IsNullOrEmpty(result.LastName) Then
        Throw New CustomException("Mandatory attribute " & pSingleSignOnInfo.AttributeLastName & " defining last name cannot be blank.")
      End If

      If String.IsNullOrEmpty(result.Email) Then
        Throw New CustomException("Mandatory attribute " & pSingleSignOnInfo.AttributeEmail & " defining email cannot be blank.")
      End If

      ' This is set only once all three mandatory attributes are present and non-empty.
      result.IsAuthenticated = True

      ' CanSignIn is optional and stays unset when the attribute is absent (Mono gives Nothing for
      ' an absent attribute, hence the Contains check).
      If searchResult.Properties.Contains(pSingleSignOnInfo.AttributeCanSignIn) AndAlso searchResult.Properties(pSingleSignOnInfo.AttributeCanSignIn).Count > 0 Then
        result.CanSignIn = CType(searchResult.Properties(pSingleSignOnInfo.AttributeCanSignIn)(0), String)
      End If

      ' The team name is read only when an attribute for it is configured and the entry has a
      ' value for it.
      If Not String.IsNullOrEmpty(pSingleSignOnInfo.AttributeTeamName) _
        AndAlso searchResult.Properties(pSingleSignOnInfo.AttributeTeamName).Count > 0 _
        AndAlso searchResult.Properties.Contains(pSingleSignOnInfo.AttributeTeamName) Then
        result.TeamName = CType(searchResult.Properties(pSingleSignOnInfo.AttributeTeamName)(0), String)
      End If

      ' On success UserParameters is always a list, empty when no parameters are configured or
      ' found. Each present attribute adds its first value under the configured ParameterName, and
      ' absent ones are skipped.
      result.UserParameters = New List(Of SSOUserParameterAttributeValue)
      If pSingleSignOnInfo.AttributeUserParameters IsNot Nothing Then
        For Each attributeUserParameter In pSingleSignOnInfo.AttributeUserParameters
          If Not String.IsNullOrEmpty(attributeUserParameter.AttributeName) _
            AndAlso searchResult.Properties.Contains(attributeUserParameter.AttributeName) Then
            result.UserParameters.Add(
              New SSOUserParameterAttributeValue() _
              With {
              .ParameterName = attributeUserParameter.ParameterName,
              .ParameterValue = CType(searchResult.Properties(attributeUserParameter.AttributeName)(0), String)
              })
          End If
        Next
      End If

      Return result

    Catch ex As CustomException
      'invalid password or missing or invalid AD attribute
      result.ErrorIsUnknown = False
      result.IsAuthenticated = False
      result.ErrorMessage = ex.Message
      ' The input is attached only to failed results, for both known and unknown errors.
      result.OriginalSingleSignOnInfo = pSingleSignOnInfo
      Return result
    Catch ex As Exception
      'unknown error (AD object not found, network error, ...)
      result.ErrorIsUnknown = True
      result.IsAuthenticated = False
      result.ErrorMessage = ex.Message
      result.OriginalSingleSignOnInfo = pSingleSignOnInfo
      Return result
    End Try
  End Function

  ''' <summary>
  ''' Replaces each character that has special meaning in an LDAP filter value with a backslash and
  ''' its two-digit hex code, and leaves other characters as they are: a\b* becomes a\5cb\2a. Null
  ''' or empty input is returned unchanged.
  ''' </summary>
  Private Function EscapeLdapFilterValue(value As String) As String
    If String.IsNullOrEmpty(value) Then
      Return value
    End If

    Dim builder As New System.Text.StringBuilder()
    For Each c As Char In value
      Select Case c
        Case "\"c
          builder.Append("\5c")
        Case "*"c
          builder.Append("\2a")
        Case "("c
          builder.Append("\28")
        Case ")"c
          builder.Append("\29")
        Case ChrW(0)
          builder.Append("\00")
        Case Else
          builder.Append(c)
      End Select
    Next
    Return builder.ToString()
  End Function

  ''' <summary>
  ''' Marks errors to be reported as known, with ErrorIsUnknown set to False. The outer handler
  ''' tells them apart from other errors by type alone.
  ''' </summary>
  Private Class CustomException
    Inherits Exception

    Public Sub New(msg As String)
      MyBase.New(msg)
    End Sub

  End Class

End Module
End Namespace
