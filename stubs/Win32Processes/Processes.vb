' Stand-in for the maker's process helper library (Brarozo.Sme.Win32Processes), which is not to be
' had: finds running processes by name over System.Diagnostics.Process.
Imports System.IO

Public NotInheritable Class Processes

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The running processes with the given name, compared without case. A program run by Mono
    ''' counts under the name of the .exe it runs, as it would on Windows.
    ''' </summary>
    Public Shared Function GetProcessByName(ByVal name As String) As List(Of Process)
        Dim found As New List(Of Process)
        For Each candidate As Process In Process.GetProcesses()
            Try
                If String.Equals(RunningName(candidate), name, StringComparison.OrdinalIgnoreCase) Then found.Add(candidate)
            Catch ex As InvalidOperationException
                ' The process ended while it was looked at.
            End Try
        Next
        Return found
    End Function

    Private Shared Function RunningName(ByVal candidate As Process) As String
        Dim commandLine As String = "/proc/" & candidate.Id & "/cmdline"
        If candidate.ProcessName.StartsWith("mono", StringComparison.OrdinalIgnoreCase) AndAlso File.Exists(commandLine) Then
            For Each argument As String In File.ReadAllText(commandLine).Split(ChrW(0))
                If argument.EndsWith(".exe", StringComparison.OrdinalIgnoreCase) Then Return Path.GetFileNameWithoutExtension(argument)
            Next
        End If
        Return candidate.ProcessName
    End Function

End Class
