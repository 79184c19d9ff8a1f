Imports System.Diagnostics.Eventing.Reader
Imports GaldeLio.SupportFileCreator5

' Exports a week of the Application log's errors, every log's critical events and the whole System
' log to the file named on the command line.
Module Program

  Sub Main(args As String())

    Dim exporter As New EventLogExporter(args(0))

    exporter(EventLogExporter.WindowsEventLogEnum.Application, StandardEventLevel.Error) = True
    exporter.AddAllByLog(EventLogExporter.WindowsEventLogEnum.System)
    exporter.AddAllByLevel(StandardEventLevel.Critical)
    exporter.StartTime = Date.Now.AddDays(-7)
    exporter.EndTime = Date.Now

    Trace.Listeners.Add(New ConsoleTraceListener)
    exporter.Export()
    Console.WriteLine(exporter.OutputFile)

  End Sub

End Module
