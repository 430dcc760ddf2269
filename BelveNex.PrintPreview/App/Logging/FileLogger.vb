' Writes diagnostic text lines to files in the user's temp folder. Three shared switches decide
' what gets written: the logging switch gates LogToFile and everything that goes through it, and
' the verbose switch gates WriteVerboseLine. WriteEntry and WriteErrorEntry always write.
' Initialize sets a shared module and procedure context, and later calls stamp every line with it.
' Because the switches and context are Shared, each new instance replaces them for all instances,
' while each instance keeps its own entry file and debug flag.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Diagnostics
Namespace App.Logging
Friend Class FileLogger
	
  Private Shared loggingSwitch As System.Diagnostics.BooleanSwitch
  Private Shared traceLevelSwitch As System.Diagnostics.TraceSwitch
  Private Shared verboseSwitch As System.Diagnostics.BooleanSwitch
  Private Shared moduleName As String
  Private Shared procedureName As String
  Private Shared lastMessageText As String ' trace時に出力したメッセージを記憶
  Private Shared logStream As FileStream
  Private logFilePath As String
  Private debugging As Boolean

	Friend Sub New()
		' The switches take their starting values from the application configuration, if it sets
		' them. The properties below can override those values at run time.
		loggingSwitch = New System.Diagnostics.BooleanSwitch(StringTable.ReadEncodedString(2743), StringTable.ReadEncodedString(2764))
		traceLevelSwitch = New System.Diagnostics.TraceSwitch(StringTable.ReadEncodedString(2849), StringTable.ReadEncodedString(2874))
		verboseSwitch = New System.Diagnostics.BooleanSwitch(StringTable.ReadEncodedString(2925), StringTable.ReadEncodedString(2942))
		' Now.Ticks goes into the name, so loggers created at different ticks write their entries
		' to separate files, and each one keeps the same file for its whole life.
		logFilePath = System.IO.Path.Combine(System.IO.Path.GetTempPath(), My.Application.Info.AssemblyName + String.Format(StringTable.ReadEncodedString(2985), Now.Ticks))
	End Sub
	
	Friend Sub WriteEntry(ByVal componentName As String, ByVal methodName As String, ByVal message As String)
		' This is not gated by any switch, and it goes to this instance's own file, not the shared
		' log used by LogToFile.
		WriteToFile(String.Format(StringTable.ReadEncodedString(2328), Now.ToString, componentName, methodName, message))
	End Sub
	''' <summary>
	''' 時間、コンポーネントなどの付属情報をつけないログログバージョン
	''' </summary>
	Friend Sub WriteToFile(ByVal message As String)
		Dim writer As StreamWriter = Nothing
        Try
            ' Each call opens and closes the file again, so no handle stays open between lines.
            ' Any failure, such as a locked file, drops the line without telling the caller.
            logStream = New FileStream(logFilePath, FileMode.Append, FileAccess.Write)
            writer = New StreamWriter(logStream)
            writer.BaseStream.Seek(0, SeekOrigin.End)
            writer.WriteLine(message)
            writer.Flush()
            writer.Close()
        Catch e As Exception
        Finally
            If writer IsNot Nothing Then writer.Close()
        End Try
	End Sub
	
	Friend Property VerboseEnabled() As Boolean
		Get
			VerboseEnabled = verboseSwitch.Enabled
		End Get
		Set(ByVal Value As Boolean)
			verboseSwitch.Enabled = Value
		End Set
	End Property
	Friend Property LoggingEnabled() As Boolean
		Get
			LoggingEnabled = loggingSwitch.Enabled
		End Get
		Set(ByVal Value As Boolean)
			loggingSwitch.Enabled = Value
		End Set
	End Property
	
	Friend Sub Initialize(ByVal componentName As String, ByVal methodName As String, Optional ByVal initialMessage As String = "")
		moduleName = componentName
		procedureName = methodName
		lastMessageText = initialMessage
		' With the default empty message, a line holding only the timestamp and context is still
		' written if logging is on.
		LogToFile(initialMessage)
	End Sub
	
	Friend Sub Reset()
		moduleName = StringTable.ReadEncodedString(2075)
		procedureName = StringTable.ReadEncodedString(2075)
		lastMessageText = StringTable.ReadEncodedString(2075)
	End Sub
	
	Friend Sub LogMessage(ByVal message As String)
		If loggingSwitch.Enabled = True Then
			' LogMessage and LogDetail differ only in the separator string placed between module
			' and procedure. LogToFile then adds its own timestamp and context in front.
			LogToFile(moduleName + StringTable.ReadEncodedString(2361) + procedureName + StringTable.ReadEncodedString(1492) + message)
		End If
	End Sub
	
	Friend Sub LogDetail(ByVal message As String)
		If loggingSwitch.Enabled = True Then
			LogToFile(moduleName + StringTable.ReadEncodedString(2376) + procedureName + StringTable.ReadEncodedString(1492) + message)
		End If
	End Sub
	Friend Sub LogToFile(ByVal message As String, _
		ByVal alsoWriteEntry As Boolean)
		LogToFile(message)
		' The line goes to both the shared log (only when logging is on) and this instance's entry
		' file (always).
		WriteEntry(moduleName, procedureName, message)
	End Sub
	Friend Sub LogToFile(ByVal message As String)
		' The message is remembered even when logging is off, so LastMessage shows the latest text
		' whether or not it was written.
		lastMessageText = message
		Dim writer As StreamWriter = Nothing
		If loggingSwitch.Enabled = True Then
			Try
                writer = File.AppendText(System.IO.Path.Combine(System.IO.Path.GetTempPath(), My.Application.Info.AssemblyName + StringTable.ReadEncodedString(2391)))
                writer.WriteLine(Now + StringTable.ReadEncodedString(1492) + moduleName + StringTable.ReadEncodedString(2400) + procedureName + StringTable.ReadEncodedString(2405) + message)
                writer.Flush()
            Catch ee As Exception
                ' The message box offers Abort, Retry and Ignore, but the answer is not read, so
                ' logging simply goes on.
                BelveNex.PrintPreview.BasPrintPreviewMain.ShowMessage(StringTable.ReadEncodedString(2410) + ee.Message, MsgBoxStyle.AbortRetryIgnore Or MsgBoxStyle.MsgBoxSetForeground)
			Finally
				If writer IsNot Nothing Then writer.Close()
			End Try
		End If
	End Sub
	Friend Sub AppendRawLine(ByVal message As String)
		Dim writer As StreamWriter = Nothing
        Try
            writer = File.AppendText(IO.Path.Combine(System.IO.Path.GetTempPath(), My.Application.Info.AssemblyName + StringTable.ReadEncodedString(2734)))
            writer.WriteLine(message)
            writer.Flush()
        Catch ee As Exception
        Finally
            If writer IsNot Nothing Then writer.Close()
        End Try
		
	End Sub
	Friend WriteOnly Property LoggingActive() As Boolean
		Set(ByVal Value As Boolean)
			loggingSwitch.Enabled = Value
		End Set
	End Property
	''' <summary>
	''' When set, the custom shapes draw their debugging marks (pixel heights) instead of arrowheads.
	''' </summary>
	Friend Property DebugMode() As Boolean
		Get
			DebugMode = debugging
		End Get
		Set(ByVal Value As Boolean)
			debugging = Value
		End Set
	End Property
	''' <summary>
	''' Records an error line as an entry, whatever the logging switch says.
	''' </summary>
	Friend Sub WriteErrorEntry(ByVal message As String)
		WriteEntry(moduleName, procedureName, message)
	End Sub
	''' <summary>
	''' Writes a debugging line to the raw file when the verbose switch is on.
	''' </summary>
	Friend Sub WriteVerboseLine(ByVal message As String)
		' The raw file is written only while the verbose switch is on, and it is independent of
		' the logging switch.
		If verboseSwitch.Enabled = True Then AppendRawLine(message)
	End Sub
	Friend Property LastMessage() As String
		Get
			LastMessage = lastMessageText
		End Get
		Set(ByVal Value As String)
			lastMessageText = Value
			' Storing the value and then calling LogToFile sets lastMessageText a second time, to
			' the same value. The line is written only if logging is on.
			LogToFile(LastMessage)
		End Set
	End Property
	
End Class
End Namespace
