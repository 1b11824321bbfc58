' At startup, rewrites a fixed XML config so each line mentioning KeyValuePairs becomes one fixed
' element, keeps the old file as a backup, then exits without showing the form.
Option Explicit On
Imports System
Imports System.IO

Public Class Form1

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Leftovers from an earlier run are removed first, because File.Move below throws if its
        ' destination exists and the append-mode writer would add to old temp content.
        If My.Computer.FileSystem.FileExists("C:\fp\datadir\WSTN\focalpoint.config_bak.xml") Then
            File.Delete("C:\fp\datadir\WSTN\focalpoint.config_bak.xml")
        End If
        If My.Computer.FileSystem.FileExists("C:\fp\datadir\WSTN\focalpoint.config.xml_temp") Then
            File.Delete("C:\fp\datadir\WSTN\focalpoint.config.xml_temp")
        End If
        If My.Computer.FileSystem.FileExists("C:\fp\datadir\WSTN\focalpoint.config.xml") Then
            Dim myLine As String
            Dim myPattern As String
            myPattern = "KeyValuePairs"
            Using mySR As StreamReader = New StreamReader("C:\fp\datadir\WSTN\focalpoint.config.xml"), myFile As StreamWriter = New StreamWriter("C:\fp\datadir\WSTN\focalpoint.config.xml_temp", True)
                While mySR.EndOfStream = False
                    myLine = mySR.ReadLine()
                    ' The pattern is plain text, so any line containing it anywhere is replaced
                    ' whole, dropping other markup on that line.
                    If System.Text.RegularExpressions.Regex.IsMatch(myLine, myPattern) Then
                        myFile.WriteLine(vbTab & "<KeyValuePairs default_commandmap=""default.commandmap.xml"" standard_commandmap=""standard.commandmap.xml"" mapped_commandmap=""mapped.commandmap.xml"" default_fontsize=""8"" default_fontweight=""4"" default_fontname=""ANSI-8x12"" type_ahead=""true"" startup_script_type=""browser"" startup_script=""""/>")
                    Else
                        myFile.WriteLine(myLine)
                    End If
                End While
            End Using
            ' Both streams are closed by now, so neither file is still held open.
            File.Move("C:\fp\datadir\WSTN\focalpoint.config.xml", "C:\fp\datadir\WSTN\focalpoint.config_bak.xml")
            File.Move("C:\fp\datadir\WSTN\focalpoint.config.xml_temp", "C:\fp\datadir\WSTN\focalpoint.config.xml")
        End If
        ' This runs even when no config exists, so the form never appears.
        Environment.Exit(0)

    End Sub

End Class
