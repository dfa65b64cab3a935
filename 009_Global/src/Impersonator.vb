Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Security.Principal

''' <summary>
''' Runs the code inside its Using block as another Windows user: logs the user on with the given
''' logon type (2 interactive, 9 new credentials) and impersonates it until disposed.
''' </summary>
Public Class Impersonator : Implements IDisposable

	<DllImport("advapi32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
	Private Shared Function LogonUser(lpszUsername As String, lpszDomain As String, lpszPassword As String, dwLogonType As Integer, dwLogonProvider As Integer, ByRef phToken As IntPtr) As Boolean
	End Function

	<DllImport("kernel32.dll", SetLastError:=True)>
	Private Shared Function CloseHandle(handle As IntPtr) As Boolean
	End Function

	Private _Token As IntPtr = IntPtr.Zero
	Private _Context As WindowsImpersonationContext

	Public Sub New(ByVal user As String, ByVal domain As String, ByVal password As String, ByVal logonType As Integer)
		' Provider 3 (WinNT50) is the one that accepts logon type 9.
		If Not LogonUser(user, domain, password, logonType, If(logonType = 9, 3, 0), _Token) Then
			Throw New Win32Exception(Marshal.GetLastWin32Error())
		End If
		_Context = WindowsIdentity.Impersonate(_Token)
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		If _Context IsNot Nothing Then _Context.Undo() : _Context = Nothing
		If _Token <> IntPtr.Zero Then CloseHandle(_Token) : _Token = IntPtr.Zero
	End Sub

End Class
