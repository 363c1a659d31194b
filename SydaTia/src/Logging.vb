' Writes exception reports and comment entries to an ErrorLog.txt file in the folder of the
' executing assembly. The text writer is opened on the first log call and then shared by every
' logging method until EndLog or Dispose closes it. The LogLevel value when the writer opens
' decides the mode: above 2 appends, and 1 or 2 recreates the file. At 0 or below, nothing is
' written. EndLog also deletes the file if it was left empty.
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Windows.Forms

Public Class Logging
  Implements IDisposable

  Private tw As TextWriter
  Private currentLog As StringBuilder
  ''' <summary>
  ''' Set to 1 by the constructor. The append or recreate choice uses its value at the first log
  ''' call, while every later call rechecks it to decide whether to write.
  ''' </summary>
  Public Property LogLevel As Integer
  Public ReadOnly Property LogFilePath As String
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Reliability", "CA2000", Justification:="appropriate")>
    Public Sub New()
    Try
      LogLevel = 1

      SetTraceFilePath()

    Catch ex As Exception
      ' Any failure to build the path becomes a plain Exception that keeps only the original
      ' message.
      Throw New Exception("Unable to create trace log file: " & ex.Message)
    End Try

  End Sub

  Private Sub SetTraceFilePath()
    ' GetDirectoryName removes the file name from the assembly's Location, so the log sits beside
    ' the assembly.
    _LogFilePath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
    _LogFilePath &= "\ErrorLog.txt"

  End Sub

  Private Function CheckFile() As Boolean
    Try
      ' Once opened, the writer is reused, so the chosen mode stays fixed until tw is reset.
      If tw IsNot Nothing Then Return True
      If LogLevel > 2 Then
        ' With LogLevel 3, entries from earlier runs are kept. With 1 or 2, the file is truncated
        ' at the first log call.
        tw = File.AppendText(LogFilePath)
      ElseIf LogLevel > 0 Then
        tw = File.CreateText(LogFilePath)
      End If
      ' This is also reached when LogLevel is 0 or below and tw stays Nothing. Callers then skip
      ' writing because they check LogLevel again.
      Return True
    Catch e As Exception
      Return False
    End Try
  End Function

  Public Sub LogException(ex As Exception, Source As String, Optional ExceptionData As String = "", Optional showError As Boolean = True)
    If CheckFile() = False Then Return

    Try
      Dim msg As String = ""
      If LogLevel > 0 Then
        msg += "EXCEPTION" & vbNewLine
        msg += "Generated on: " & Date.Now.ToShortDateString() & " " & Date.Now.ToShortTimeString() & vbNewLine
        msg += "Message: " & ex.Message & vbNewLine
        msg += "Source: " & Source & vbNewLine

        ' Data that is only whitespace is treated as absent.
        If Trim(ExceptionData).Length > 0 Then
          msg += "Additional Data: " & ExceptionData & vbNewLine
        End If

        msg += "Full exception:" & vbNewLine & ex.ToString() & vbNewLine

        If ex.InnerException IsNot Nothing Then
          msg += "Inner exception: " & ex.InnerException.Message & vbNewLine
        End If

        tw.WriteLine(msg)
        ' Flushing after each entry keeps the file current even if EndLog is never called.
        tw.Flush()
      End If

      If showError Then
        MessageBox.Show(ex.Message, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
      End If

    Catch
    End Try

  End Sub

  Public Sub LogComment(message As String, Optional source As String = "")
    If CheckFile() = False Then Return
    Dim msg As String
        Try
            If LogLevel > 0 Then
        msg += "LOG ENTRY" & vbNewLine
        msg += "Generated on: " & Date.Now.ToShortDateString() & " " & Date.Now.ToShortTimeString() & vbNewLine
        msg += "Message: " & message & vbNewLine
        msg += "Source: " & source & vbNewLine

                tw.WriteLine(msg)
                tw.Flush()
            End If
        Catch

        End Try

    End Sub

    Public Sub EndLog()
    If tw IsNot Nothing Then
      Try
        tw.Close()
        tw = Nothing
        ' remove file if empty
        Dim fileInfo As New FileInfo(LogFilePath)

        ' Closing before this check lets the length reflect all written content and frees the file
        ' for deletion.
        If fileInfo.Length = 0 Then
          File.Delete(LogFilePath)
        End If

      Catch ex As Exception
      End Try
    End If

  End Sub


#Region "IDisposable Support"
    Private disposedValue As Boolean = False    ' To detect redundant calls

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
      ' Closes the writer like EndLog does, but leaves an empty file in place.
      If tw IsNot Nothing Then
        Try
          tw.Close()
          tw = Nothing
        Catch ex As Exception

        End Try
      End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
