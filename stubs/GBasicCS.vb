' Stand-in for the suite's GBasicCS library (not available here): tracing to
' System.Diagnostics.Trace, one source per library.
Namespace GBasicCS

    Public Enum TraceLevel
        [Error] = 1
        Warning = 2
        Info = 3
        Verbose = 4
    End Enum

    Public Enum TraceSourceEnum
        GBasic
        GTransmission
    End Enum

    Public Class GTrace
        Private Shared ReadOnly Traces As New Dictionary(Of TraceSourceEnum, GTrace)
        Private ReadOnly mSource As TraceSourceEnum

        Private Sub New(ByVal source As TraceSourceEnum)
            mSource = source
        End Sub

        Public Shared Function GetTrace(ByVal source As TraceSourceEnum, ByVal create As Boolean) As GTrace
            SyncLock Traces
                If Not Traces.ContainsKey(source) AndAlso create Then Traces(source) = New GTrace(source)
                Return If(Traces.ContainsKey(source), Traces(source), Nothing)
            End SyncLock
        End Function

        Public Sub Print(ByVal level As TraceLevel, ByVal msg As String)
            System.Diagnostics.Trace.WriteLine(Now.ToString("HH:mm:ss") & " " & level.ToString() & " " & msg, mSource.ToString())
        End Sub
    End Class

End Namespace
