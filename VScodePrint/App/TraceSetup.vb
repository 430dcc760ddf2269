' Builds a text trace listener for a file in the temporary folder named after the assembly, sets
' Trace.AutoFlush, and creates Shared switches.
Namespace App
    Friend Class TraceSetup
        Private ReadOnly mStopwatch As New Stopwatch

        Private Shared mBooleanSwitch As System.Diagnostics.BooleanSwitch
        Private Shared mTraceSwitch As System.Diagnostics.TraceSwitch

        Private mListener As TextWriterTraceListener
        Friend Sub New()
            mListener = New TextWriterTraceListener(IO.Path.Combine(IO.Path.GetTempPath, My.Application.Info.AssemblyName &
                                                 StringTable.GetString(13146)))

            ' AutoFlush belongs to Trace as a whole, so it holds for every listener in the
            ' process.
            Trace.AutoFlush = True
            ' The same string-table entries as in TraceConfig give these switches the same names.
            mBooleanSwitch = New BooleanSwitch(StringTable.GetString(24227), StringTable.GetString(24248))
            mTraceSwitch = New TraceSwitch(StringTable.GetString(24333), StringTable.GetString(24358))
        End Sub

    End Class
End Namespace
