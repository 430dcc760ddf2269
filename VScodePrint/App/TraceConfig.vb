' Creates the general, verbose and trace-level switches from string-table names and descriptions,
' sets the add-in's log file path in the temporary folder, and exposes the switch states through
' properties. The switches and message fields are Shared, so each new TraceConfig replaces the
' switches that every instance reads.
Namespace App
    Partial Friend Class TraceConfig

        Private Shared mGeneralSwitch As BooleanSwitch
        Private Shared mTraceLevelSwitch As TraceSwitch
        Private Shared mVerboseSwitch As BooleanSwitch
        Friend Sub New()

            mGeneralSwitch = New BooleanSwitch(StringTable.GetString(24227), StringTable.GetString(24248))

            mVerboseSwitch = New BooleanSwitch(StringTable.GetString(25350), StringTable.GetString(25383))

            mTraceLevelSwitch = New TraceSwitch(StringTable.GetString(24333), StringTable.GetString(24358))
            ' The product name, the version and the current tick count are the arguments to the
            ' string-table format that builds the file name.
            AddInGlobals.LogFilePath = IO.Path.Combine(IO.Path.GetTempPath, String.Format(StringTable.GetString(25440), My.Application.Info.ProductName,
                                                                 My.Application.Info.Version, Now.Ticks))
        End Sub
        ''' <summary>
        ''' Reads and writes the switch's Enabled directly; nothing is cached here.
        ''' </summary>
        Friend Property VerboseEnabled As Boolean
            Get
                Return mVerboseSwitch.Enabled
            End Get
            Set
                mVerboseSwitch.Enabled = value
            End Set
        End Property
        Friend Property GeneralEnabled As Boolean
            Get
                Return mGeneralSwitch.Enabled
            End Get
            Set
                mGeneralSwitch.Enabled = value
            End Set
        End Property

        ''' <summary>
        ''' True turns the general switch off.
        ''' </summary>
        Friend WriteOnly Property GeneralSwitchOff As Boolean
            Set
                mGeneralSwitch.Enabled = Not value
            End Set
        End Property
        Private Shared msLogFolder As String
        Private Shared msLogFile As String
        Private Shared msLastMessage As String
        Private Shared mLogStream As IO.FileStream


        ''' <summary>
        ''' Setting stores the text first and then hands the stored value to WriteMessage.
        ''' </summary>
        Friend Property LastMessage As String
            Get
                Return msLastMessage
            End Get
            Set
                msLastMessage = value
                WriteMessage(LastMessage)
            End Set
        End Property
    End Class
End Namespace
