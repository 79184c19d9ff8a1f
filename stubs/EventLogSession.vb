' Stand-in for the Windows Event Log API (System.Diagnostics.Eventing.Reader), used off Windows,
' where no event log exists. It holds only the members that this project calls.

Imports System.Globalization
Imports System.IO

Namespace System.Diagnostics.Eventing.Reader

  Public Enum StandardEventLevel
    LogAlways = 0
    Critical = 1
    [Error] = 2
    Warning = 3
    Informational = 4
    Verbose = 5
  End Enum

  Public Enum PathType
    LogName = 1
  End Enum

  Public Class EventLogSession
    Implements IDisposable

    ''' <summary>
    ''' No events exist here: the file gets the query it is handed, which shows what the
    ''' caller asked the log for.
    ''' </summary>
    Public Sub ExportLogAndMessages(path As String, pathType As PathType, query As String, targetFilePath As String,
                                    tolerateQueryErrors As Boolean, targetCultureInfo As CultureInfo)
      File.WriteAllText(targetFilePath, query)
    End Sub

    ''' <summary>Nothing is held here to release.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

  End Class

End Namespace
