' Builds log text in a StringBuilder, one line at a time, with optional timestamps and error or
' internal markers, and times steps with one shared Stopwatch. NewLine records where the current
' line starts so that a later call can overwrite it. Before starting a new line, it replays any
' lines queued by NewPendingLine. Access to the text locks on the builder, but the pending queue
' and the stopwatch are not locked.
Imports System.Text
Imports System.Collections.Generic
Imports System.Diagnostics


Public Class LogBuilder

	''' <summary>
	''' Offset just after the last line break, where the current line begins; replaceCurrent cuts
	''' the text back to this point.
	''' </summary>
	Private _CurrentLineStartIndex As Integer = 0
	Public StringBuilder As System.Text.StringBuilder = New System.Text.StringBuilder
	Public ReadOnly Property Length As Integer
		Get
			SyncLock StringBuilder
				Return StringBuilder.Length
			End SyncLock
		End Get
	End Property
	Public StopWatch As New System.Diagnostics.Stopwatch
	''' <summary>
	''' Added to the UTC clock before timestamps are formatted, so lines still carry the "UTC" label
	''' but show the shifted time.
	''' </summary>
	Public TimeOffset As TimeSpan = TimeSpan.Zero

	Private _PendingLines As New List(Of PendingLine)

	Public Function Write(ByVal text As String, Optional ByVal formatting As Enums.FormattingOptions = Enums.FormattingOptions.Regular) As LogBuilder
		SyncLock StringBuilder
			If (formatting = Enums.FormattingOptions.Error) Then StringBuilder.Append("[#cd-error]")
			If (formatting = Enums.FormattingOptions.Internal) Then StringBuilder.Append("[#cd-internal]")
			StringBuilder.Append(text)
			If (formatting = Enums.FormattingOptions.Error) Then StringBuilder.Append("[/cd-error]")
			If (formatting = Enums.FormattingOptions.Internal) Then StringBuilder.Append("[/cd-internal]")
		End SyncLock
		Return Me
	End Function

	Public Function NewLine(ByVal text As String, Optional ByVal timestamp As Boolean = True, Optional ByVal formatting As Enums.FormattingOptions = Enums.FormattingOptions.Regular, Optional ByVal replaceCurrent As Boolean = False, Optional ByVal startWatch As Boolean = False) As LogBuilder

		If (replaceCurrent) Then
			' replace
			SyncLock StringBuilder
				' Removes the current line up to the end, so the timestamp and text below are
				' written in its place. Pending lines stay queued on this path.
				StringBuilder.Remove(_CurrentLineStartIndex, StringBuilder.Length - _CurrentLineStartIndex)
			End SyncLock
		Else
			' roll pending
			If (_PendingLines.Count > 0) Then
				' The queue is copied and cleared before it is replayed, so each recursive NewLine
				' sees it empty and does not replay the same lines again.
				Dim lines() As PendingLine = _PendingLines.ToArray
				_PendingLines.Clear()
				For Each _pending As PendingLine In lines
					NewLine(_pending.Text, _pending.Timestamp, _pending.Formatting, False, False)
				Next
			End If
			SyncLock StringBuilder
				' Write takes the same lock again, which Monitor allows on the same thread. The
				' very first line gets no leading break.
				If StringBuilder.Length > 0 Then Write(Environment.NewLine, Enums.FormattingOptions.Regular)
				_CurrentLineStartIndex = StringBuilder.Length
			End SyncLock
		End If

		If (timestamp) Then Write("[" & (Date.UtcNow.Add(TimeOffset)).ToString("yyyy-MM-dd HH:mm:ss") & " UTC] ", Enums.FormattingOptions.Regular)
		If (text IsNot Nothing) Then Write(text, formatting)
		If (startWatch) Then StopWatch.Restart()

		Return Me

	End Function

	Public Function NewPendingLine(ByVal text As String, Optional ByVal timestamp As Boolean = False, Optional ByVal formatting As Enums.FormattingOptions = Enums.FormattingOptions.Regular) As LogBuilder
		_PendingLines.Add(New PendingLine(text, timestamp, formatting))
		Return Me
	End Function

	Public Function SkipLine() As LogBuilder
		NewLine(Nothing, False, Enums.FormattingOptions.Regular, False, False)
		Return Me
	End Function


	Private Class PendingLine

		Public Text As String
		Public Timestamp As Boolean
		Public Formatting As Enums.FormattingOptions

		Public Sub New(ByVal text As String, Optional ByVal timestamp As Boolean = True, Optional ByVal formatting As Enums.FormattingOptions = Enums.FormattingOptions.Regular)
			Me.Text = text
			Me.Timestamp = timestamp
			Me.Formatting = formatting
		End Sub

	End Class


	''' <summary>
	''' The quoted literals surround a grouped integer, so 1234 ms becomes "(1,234ms)" where the
	''' culture groups with commas. With stopWatch True, the watch is stopped before it is read and
	''' reset afterwards, leaving it stopped at zero. With False, it keeps running.
	''' </summary>
	Public Function WriteElapsedTime(Optional ByVal format As String = "'('#,0'ms)'", Optional ByVal stopWatch As Boolean = True) As LogBuilder
		If (stopWatch) Then Me.StopWatch.Stop()
		Me.Write(Me.StopWatch.ElapsedMilliseconds.ToString(format), Enums.FormattingOptions.Regular)
		If (stopWatch) Then Me.StopWatch.Reset()
		Return Me
	End Function

	Public Function WriteOKWithElapsedTime(Optional ByVal stopWatch As Boolean = True) As LogBuilder
		Me.WriteElapsedTime("'OK ('#,0'ms)'", stopWatch)
		Return Me
	End Function

	Public Overrides Function ToString() As String
		SyncLock StringBuilder
			Return StringBuilder.ToString()
		End SyncLock
	End Function

End Class
