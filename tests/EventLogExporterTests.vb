Imports System.Diagnostics.Eventing.Reader
Imports System.IO
Imports GaldeLio.SupportFileCreator5
Imports Xunit
Imports Log = GaldeLio.SupportFileCreator5.EventLogExporter.WindowsEventLogEnum

' Off Windows, Export writes through the stand-in in stubs/, which puts the query it is handed in
' the output file.
Public Class EventLogExporterTests
  Implements IDisposable

  ''' <summary>
  ''' xUnit builds a new instance for each test, so every test gets its own temp path; Export writes
  ''' to this path plus ".evtx", which Dispose removes, and File.Delete does nothing when the file
  ''' is absent.
  ''' </summary>
  Private ReadOnly msPath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N"))

  Public Sub Dispose() Implements IDisposable.Dispose
    File.Delete(msPath & ".evtx")
  End Sub

  ''' <summary>
  ''' Builds one expected Select element, with the comparison signs XML-escaped as the exporter
  ''' writes them; Levels is the "Level=n or ..." list in ascending order.
  ''' </summary>
  Private Function SelectNode(LogName As String, Levels As String) As String
    Return $"<Select Path=""{LogName}"">*[System[({Levels}) and TimeCreated[@SystemTime &gt;= ""2017-04-09T04:00:00""]" &
      " and TimeCreated[@SystemTime &lt;= ""2017-04-14T04:00:00""]]]</Select>"
  End Function

  ''' <summary>
  ''' Both bounds are UTC, and SelectNode expects the same 04:00:00 hour, so the exporter writes UTC
  ''' times unshifted.
  ''' </summary>
  Private Function NewExporter() As EventLogExporter
    Return New EventLogExporter(msPath) With {
      .StartTime = New Date(2017, 4, 9, 4, 0, 0, DateTimeKind.Utc),
      .EndTime = New Date(2017, 4, 14, 4, 0, 0, DateTimeKind.Utc)}
  End Function

  <Fact>
  Public Sub ExportWritesTheChosenLogsLevelsAndTimes()
    Dim e = NewExporter()
    e.AddAllByLevel(StandardEventLevel.Critical)
    ' Selects come out in log order, not call order; Security gets only Critical (Level=1), Setup
    ' all six levels 0 to 5, and Application "Level=1 or Level=2".
    e(Log.System, StandardEventLevel.Warning) = True
    e.AddAllByLog(Log.Setup)
    e(Log.Application, StandardEventLevel.Error) = True

    e.Export()

    Assert.Equal("<QueryList><Query Id=""0"" Path=""Application"">" &
      SelectNode("Application", "Level=1 or Level=2") & SelectNode("Security", "Level=1") &
      SelectNode("Setup", "Level=0 or Level=1 or Level=2 or Level=3 or Level=4 or Level=5") &
      SelectNode("System", "Level=1 or Level=3") & "</Query></QueryList>", File.ReadAllText(msPath & ".evtx"))
  End Sub

  <Fact>
  Public Sub OutOfRangeLogsAndLevelsReadFalseAndAreNotStored()
    Dim e = NewExporter()
    ' Out-of-range enum values are ignored, so nothing is stored and Export still sees an empty
    ' choice.
    e(CType(4, Log), StandardEventLevel.Error) = True
    e(Log.Application, CType(6, StandardEventLevel)) = True
    e.AddAllByLog(CType(-1, Log))
    e.AddAllByLevel(CType(6, StandardEventLevel))

    Assert.False(e(CType(4, Log), StandardEventLevel.Error))
    Assert.False(e(Log.Application, CType(6, StandardEventLevel)))
    Assert.Throws(Of InvalidOperationException)(Sub() e.Export())
  End Sub

  <Fact>
  Public Sub ClearingALogsLastLevelDropsItFromTheQuery()
    Dim e = NewExporter()
    e(Log.Security, StandardEventLevel.Error) = True
    e(Log.Security, StandardEventLevel.Warning) = True
    ' Security keeps only Warning (Level=3), while System loses its only level and vanishes, yet
    ' the Query Path stays Application.
    e(Log.Security, StandardEventLevel.Error) = False
    e(Log.System, StandardEventLevel.Error) = True
    e(Log.System, StandardEventLevel.Error) = False

    e.Export()

    Assert.Equal("<QueryList><Query Id=""0"" Path=""Application"">" & SelectNode("Security", "Level=3") &
      "</Query></QueryList>", File.ReadAllText(msPath & ".evtx"))
  End Sub

  <Fact>
  Public Sub OutputFileEndsInEvtx()
    Assert.Equal("support.evtx", New EventLogExporter("support").OutputFile)
    ' An existing extension in any case is kept, not doubled.
    Assert.Equal("support.EVTX", New EventLogExporter("support.EVTX").OutputFile)
  End Sub

  <Fact>
  Public Sub ExportRefusesAnEmptyChoice()
    Assert.Throws(Of InvalidOperationException)(Sub() NewExporter().Export())
    ' The refusal comes before any file is written.
    Assert.False(File.Exists(msPath & ".evtx"))
  End Sub

  <Fact>
  Public Sub ExportRefusesAnExistingFileAndTracesTheFailure()
    Dim e = NewExporter()
    e.AddAllByLog(Log.Application)
    File.WriteAllText(msPath & ".evtx", "kept")
    Dim traced As New StringWriter
    Dim listener As New TextWriterTraceListener(traced)
    Trace.Listeners.Add(listener)
    Try
      Dim ex = Assert.Throws(Of IOException)(Sub() e.Export())
      ' Flushes buffered listener output before the text is matched.
      Trace.Flush()
      ' Exit is traced after the exception message, so the trace closes even on failure.
      Assert.Matches($"Enter Export.*\n.*{Text.RegularExpressions.Regex.Escape(ex.Message)}.*\n.*Exit Export", traced.ToString)
    Finally
      ' Trace.Listeners is shared by all tests, so the listener must not outlive this one.
      Trace.Listeners.Remove(listener)
    End Try
    Assert.Equal("kept", File.ReadAllText(msPath & ".evtx"))
  End Sub

End Class
