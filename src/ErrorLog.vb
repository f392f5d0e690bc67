' Appends timestamped failure messages to a daily-named text file in a fixed log folder, opening
' and closing the file on every write.
Option Explicit On 
Option Strict On
Public Class ErrorLog

    Private s_errMsg As String
    Private s_filename As String
    Private objsw As System.IO.StreamWriter

    Sub New()
        ' The name is fixed at construction as day, month, then four-digit year, so an instance
        ' that lives past midnight keeps using the first day's file.
        s_filename = "c:\logs\GenericDBManipulation" & Date.Now.Day.ToString("00") & Date.Now.Month.ToString("00") & Date.Now.Year & ".txt"
    End Sub
    Public Sub WriteLog(ByVal ErrorMessage As String)
        Try
            If objsw Is Nothing Then
                If Not System.IO.Directory.Exists("c:\logs") Then
                    System.IO.Directory.CreateDirectory("c:\logs")
                End If
            End If
            objsw = New System.IO.StreamWriter(s_filename, True)
            objsw.WriteLine(New String("*"c, 10))
            objsw.WriteLine("Time : " & Date.Now.ToString)
            objsw.WriteLine("Message : " & ErrorMessage)
            objsw.Close()
        Catch ex As Exception

        End Try
    End Sub
End Class
