' Stand-in for WMI's System.Management, which Mono does not implement: it answers the
' Win32_Process queries that MonService.CheckingProcess makes from this machine's /proc.
' Built into the service in place of the framework's System.Management off Windows.

Namespace Global.System.Management

    ''' <summary>
    ''' Runs "SELECT * FROM Win32_Process WHERE CommandLine LIKE '…' [AND CommandLine LIKE '…']…",
    ''' with % as the wildcard, against the command lines of the processes that run now.
    ''' </summary>
    Public Class ManagementObjectSearcher
        Inherits ComponentModel.Component

        Private ReadOnly conditions As New List(Of Regex)

        Public Sub New(ByVal queryString As String)
            Dim query As Match = Regex.Match(queryString, "^\s*SELECT\s+\*\s+FROM\s+Win32_Process\s+WHERE\s+(.+?)\s*$", RegexOptions.IgnoreCase)
            If Not query.Success Then Throw New NotSupportedException("Query not supported: " & queryString)
            For Each condition As String In Regex.Split(query.Groups(1).Value, "\s+AND\s+", RegexOptions.IgnoreCase)
                Dim likeMatch As Match = Regex.Match(condition, "^CommandLine\s+LIKE\s+'(.*)'$", RegexOptions.IgnoreCase)
                If Not likeMatch.Success Then Throw New NotSupportedException("Condition not supported: " & condition)
                Dim pattern As String = "^" & Regex.Escape(likeMatch.Groups(1).Value).Replace("%", ".*") & "$"
                conditions.Add(New Regex(pattern, RegexOptions.IgnoreCase Or RegexOptions.Singleline))
            Next
        End Sub

        ''' <summary>One ManagementObject for each process whose command line meets every condition.</summary>
        Public Function [Get]() As ManagementObjectCollection
            Dim found As New List(Of ManagementObject)
            For Each folder As String In IO.Directory.GetDirectories("/proc")
                If Not Regex.IsMatch(IO.Path.GetFileName(folder), "^\d+$") Then Continue For
                Dim commandLine As String
                Try
                    ' Arguments are separated by NUL bytes; a kernel thread has none.
                    commandLine = IO.File.ReadAllText(IO.Path.Combine(folder, "cmdline")).TrimEnd(ChrW(0)).Replace(ChrW(0), " "c)
                Catch ex As IO.IOException
                    Continue For ' the process ended meanwhile
                Catch ex As UnauthorizedAccessException
                    Continue For
                End Try
                If commandLine <> "" AndAlso conditions.TrueForAll(Function(c) c.IsMatch(commandLine)) Then
                    found.Add(New ManagementObject())
                End If
            Next
            Return New ManagementObjectCollection(found)
        End Function
    End Class

    Public Class ManagementObjectCollection
        Implements IEnumerable, IDisposable

        Private ReadOnly items As List(Of ManagementObject)

        Friend Sub New(ByVal items As List(Of ManagementObject))
            Me.items = items
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return items.GetEnumerator()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            items.Clear()
        End Sub
    End Class

    Public Class ManagementObject
    End Class

End Namespace
