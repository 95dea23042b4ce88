Option Strict Off
Option Explicit On

Imports System.IO

''' <summary>
''' Runs Auto-Update for Trends (product 3): New() starts UpdateClient.exe from the work directory
''' with this school's institution code and shared folder, as -Name:value arguments.
''' </summary>
Public Class UpdateClass
    Private Const TrendsProductId As Integer = 3

    Public Sub New()
        Try
            Dim updateProcess As New Process
            With updateProcess.StartInfo
                .UseShellExecute = True
                ' WrkDir ends in a backslash, which is no folder name outside Windows.
                .WorkingDirectory = WrkDir.TrimEnd("\"c)
                .FileName = Path.Combine(WrkDir.TrimEnd("\"c), "UpdateClient.exe")
                ' A trailing backslash would escape the closing quote, so it is left off.
                .Arguments = "-ProductId:" & TrendsProductId &
                             " -InstitutionCode:" & school_id &
                             " -TrendsSharedPath:""" & ServerPath.TrimEnd("\"c) & """"
            End With
            updateProcess.Start()
        Catch ex As Exception
            WriteLog(2100, "UpdateClass.New()", ex.Message)
        End Try
    End Sub
End Class
