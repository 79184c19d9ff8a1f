' Collects a choice of event levels for each of four Windows logs and turns it, with a start and
' end time, into an event query. Export then writes the matching events and their messages to an
' EVTX file. Callers set OutputFile, StartTime, EndTime and the log/level flags before calling
' Export. Every flag write recomputes a per-log requested flag, and BuildXPath emits a Select only
' for requested logs, so every Select has at least one level.
Imports System.IO
Imports GaldeLio.Common5
Imports System.Diagnostics.Eventing.Reader
Imports System.Globalization

Partial Public NotInheritable Class EventLogExporter

  ''' <summary>
  ''' Values double as row indexes into mbLevels and mbLogsRequested, and First and Last bound every
  ''' range check.
  ''' </summary>
  Public Enum WindowsEventLogEnum
    Application = 0
    Security = 1
    Setup = 2
    System = 3
    First = Application
    Last = System
  End Enum

  ''' <summary>
  ''' Dimension numbers of mbLevels, passed to GetLowerBound and GetUpperBound, not element indexes.
  ''' </summary>
  Private Const INDEX_LOG As UInt32 = 0
  Private Const INDEX_LEVEL As UInt32 = 1

  ''' <summary>
  ''' Rows are logs 0 to 3 and columns are StandardEventLevel values 0 (LogAlways) to 5 (Verbose),
  ''' giving a four by six table.
  ''' </summary>
  Dim mbLevels(,) As Boolean
  ''' <summary>
  ''' True when any level in that log's row is set, and kept current by SetLogsActive after each
  ''' write.
  ''' </summary>
  Dim mbLogsRequested() As Boolean

  Dim msOutputPath As String
  Dim mStartTime As Date
  Dim mEndTime As Date

  ' ==================================================================================================

  Public Sub New()

    '  One row a log and one column a level, from the bounds of their enums.

    ReDim mbLevels(WindowsEventLogEnum.Last, StandardEventLevel.Verbose)
    ReDim mbLogsRequested(WindowsEventLogEnum.Last)

  End Sub

  Public Sub New(OutputFile As String)

    Me.New

    Me.OutputFile = OutputFile

  End Sub

  ''' <summary>
  ''' An out-of-range log or level reads as False and its writes are ignored, so callers need no
  ''' checks.
  ''' </summary>
  Default Public Property IncludeType(Log As WindowsEventLogEnum, Level As StandardEventLevel) As Boolean
    Get
      If (Log >= WindowsEventLogEnum.First _
        And Log <= WindowsEventLogEnum.Last) _
        AndAlso (Level >= StandardEventLevel.LogAlways _
        And Level <= StandardEventLevel.Verbose) Then

        Return mbLevels(Log, Level)

      Else

        Return False

      End If

    End Get

    Set(value As Boolean)

      If ((Log >= WindowsEventLogEnum.First) _
        And (Log <= WindowsEventLogEnum.Last)) _
        AndAlso ((Level >= StandardEventLevel.LogAlways) _
        And (Level <= StandardEventLevel.Verbose)) Then

        mbLevels(Log, Level) = value

        ' Rescans the whole row after the write, so clearing a log's last set level drops that log
        ' from the query.
        SetLogsActive(Log)

      End If

    End Set

  End Property

  Public Property OutputFile

    Get

      Return msOutputPath

    End Get

    Set(value)

      '  Read in a file for the output, and ensure it is in EVTX format.

      msOutputPath = CStr(value)

      ' The check ignores case, so "out.EVTX" is kept while "out.txt" becomes "out.txt.evtx".
      If Not (msOutputPath.ToLower.EndsWith(".evtx")) Then

        msOutputPath &= ".evtx"

      End If

    End Set

  End Property

  Public Property StartTime As Date
    Get
      Return mStartTime
    End Get

    Set(value As Date)
      mStartTime = value
    End Set
  End Property

  Public Property EndTime As Date
    Get
      Return mEndTime
    End Get

    Set(value As Date)
      mEndTime = value
    End Set
  End Property

  ' ==================================================================================================

  ''' <summary>Exports a data file containing selected events from the Windows Event Log.</summary>

  Public Sub Export()

    Dim es As EventLogSession
    Dim sXPath As String

    ___BRDebug.EnterMethod2(DebugMode.Normal, "", "Export", "D:\Developer\Repos\SupportFile\SupportFileCreator\EventLogExporter.vb", 145)

    Try

      ' An existing file stops the export before any query is built, so an earlier export is never
      ' overwritten.
      If My.Computer.FileSystem.FileExists(msOutputPath) Then Throw New IOException($"The output file '{msOutputPath}' already exists.")

      sXPath = BuildXPath()

      If sXPath = "" Then
        Throw New InvalidOperationException("No logs were requested.")
      End If

      ' Create the Export log

      es = New EventLogSession

      ' The query XML holds a Select for each requested log. True lets the export continue past
      ' query errors, and messages are rendered in the current culture.
      es.ExportLogAndMessages("Application", PathType.LogName,
        sXPath, msOutputPath, True, CultureInfo.CurrentCulture)

    Catch ex As Exception
      ___BRDebug.AppendException2(ex)
      Throw

    Finally
      If es IsNot Nothing Then es.Dispose()
      ___BRDebug.ExitMethod2(DebugMode.Normal, "", "Export", "D:\Developer\Repos\SupportFile\SupportFileCreator\EventLogExporter.vb", 167)

    End Try

  End Sub

  ' ==================================================================================================

  ''' <summary>Changes a start or end date to UTC as a string.</summary>

  Private Function FormatStartTime() As String
    ' A Date whose Kind is not UTC is treated as local and shifted, and "s" gives a sortable
    ' timestamp with no zone suffix.
    Return TimeZoneInfo.ConvertTimeToUtc(mStartTime).ToString("s")
  End Function

  Private Function FormatEndTime() As String
    Return TimeZoneInfo.ConvertTimeToUtc(mEndTime).ToString("s")
  End Function

  Private Function BuildXPath() As String

    Dim sXPath As String = ""
    Dim bAnyNodesAdded As Boolean = False

    ' Logs are appended in enum order, and the closing tags are added only when at least one
    ' Select was written.
    sXPath = "<QueryList><Query Id=""0"" Path=""Application"">"

    If mbLogsRequested(WindowsEventLogEnum.Application) Then

      sXPath &= BuildNode(WindowsEventLogEnum.Application, "Application")
      bAnyNodesAdded = True

    End If

    If mbLogsRequested(WindowsEventLogEnum.Security) Then

      sXPath &= BuildNode(WindowsEventLogEnum.Security, "Security")
      bAnyNodesAdded = True

    End If

    If mbLogsRequested(WindowsEventLogEnum.Setup) Then

      sXPath &= BuildNode(WindowsEventLogEnum.Setup, "Setup")
      bAnyNodesAdded = True

    End If

    If mbLogsRequested(WindowsEventLogEnum.System) Then

      sXPath &= BuildNode(WindowsEventLogEnum.System, "System")
      bAnyNodesAdded = True

    End If

    If Not bAnyNodesAdded Then

      Return String.Empty

    Else

      Return sXPath & "</Query></QueryList>"

    End If

  End Function

  ''' <summary>
  ''' Builds one Select as an OR of the log's chosen levels, ANDed with the inclusive time window.
  ''' </summary>
  Private Function BuildNode(Log As WindowsEventLogEnum, LogName As String) As String

    Dim sXPath As String = ""

    ' Determine if the Log is valid

    If Log < WindowsEventLogEnum.First Or Log > WindowsEventLogEnum.Last Then

      Return sXPath

    Else

      sXPath &= "<Select Path=""" & LogName & """>"

    End If

    '  Add to the XML in the form:
    '  TimeCreated[@SystemTime&gt;='2017-04-09T04:00:00.000Z'
    '  and @SystemTime&lt;='2017-04-14T04:00:00.000Z']"

    sXPath &= "*[System[("

    ' Each set level adds "Level=n or ", so with levels 2 and 3 set the text ends "Level=2 or
    ' Level=3 or ".
    For l = CType(StandardEventLevel.LogAlways, UInt32) To CType(StandardEventLevel.Verbose, UInt32)

      If IncludeType(Log, l) Then

        sXPath &= "Level=" & CStr(l) & " or "

      End If

    Next

    ' Strips the trailing " or " to leave "Level=2 or Level=3". Only logs with a set level reach
    ' here, so there is always one to strip.
    sXPath = Left(sXPath, sXPath.Length - " or ".Length)

    ' The comparison signs are written as XML entities because the whole query is an XML document.
    sXPath &= ") and TimeCreated[@SystemTime &gt;= """ & FormatStartTime() &
              """] and TimeCreated[@SystemTime &lt;= """ & FormatEndTime() & """]"

    sXPath &= "]]"
    sXPath &= "</Select>"

    Return sXPath

  End Function

  Public Sub AddAllByLog(Log As WindowsEventLogEnum)

    '  Sets the whole row in the debug table to true

    If Log >= WindowsEventLogEnum.First And Log <= WindowsEventLogEnum.Last Then

      ' Writes through IncludeType so that each write also updates the log's requested flag.
      For lLevel As UInt32 = mbLevels.GetLowerBound(INDEX_LEVEL) To mbLevels.GetUpperBound(INDEX_LEVEL)

        IncludeType(Log, lLevel) = True

      Next

    End If

  End Sub

  Public Sub AddAllByLevel(Level As StandardEventLevel)

    '  Sets the whole column in the debug table to true

    If Level >= StandardEventLevel.LogAlways And Level <= StandardEventLevel.Verbose Then

      ' Casts each row index back to the log enum, so every log gets the given level.
      For lLog As UInt32 = mbLevels.GetLowerBound(INDEX_LOG) To mbLevels.GetUpperBound(INDEX_LOG)

        IncludeType(CType(lLog, WindowsEventLogEnum), Level) = True

      Next

    End If

  End Sub

  Private Sub SetLogsActive(Log As WindowsEventLogEnum)

    '  Step through the log levels and determine if any have been activated.  If so,
    '  mark the log as requested.  Otherwise, leave it cleared.

    mbLogsRequested(Log) = False

    For lLevel As UInt32 = mbLevels.GetLowerBound(INDEX_LEVEL) To mbLevels.GetUpperBound(INDEX_LEVEL)

      If IncludeType(Log, lLevel) = True Then
        mbLogsRequested(Log) = True

        Exit For

      End If

    Next

  End Sub

End Class
