Imports System.Diagnostics

Public Enum DebugMode
  Normal = 0
End Enum

''' <summary>
''' Writes a method trace through <see cref="Trace"/>, so that every listener the calling program
''' adds gets it. The mode is each line's category.
''' </summary>
Public NotInheritable Class ___BRDebug

  Private Sub New()
  End Sub

  Public Shared Sub EnterMethod2(Mode As DebugMode, Text As String, MethodName As String, SourceFile As String, Line As Integer)
    Trace.WriteLine($"Enter {MethodName} {Text} ({SourceFile}, line {Line})", Mode.ToString)
  End Sub

  Public Shared Sub AppendException2(ex As Exception)
    Trace.WriteLine($"{ex.GetType.FullName}: {ex.Message}", "Exception")
  End Sub

  Public Shared Sub ExitMethod2(Mode As DebugMode, Text As String, MethodName As String, SourceFile As String, Line As Integer)
    Trace.WriteLine($"Exit {MethodName} {Text} ({SourceFile}, line {Line})", Mode.ToString)
  End Sub

End Class
