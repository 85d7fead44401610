' Stand-in for Windows Management Instrumentation (WMI), which these machines lack: it serves the
' instances of a repository file named by the environment variable WMI_REPOSITORY. A line
' "[ClassName]" starts an instance of that class, "Property=Value" lines give its properties, and a
' value written "{a, b}" is a String() array.

Public Class ManagementObjectSearcher
    Private ReadOnly className As String

    Public Sub New(scope As String, queryString As String)
        ' Only "SELECT * FROM ClassName" is asked for.
        className = queryString.Substring(queryString.IndexOf(" FROM ", StringComparison.OrdinalIgnoreCase) + 6).Trim()
    End Sub

    Public Function [Get]() As ManagementObjectCollection
        Dim path As String = Environment.GetEnvironmentVariable("WMI_REPOSITORY")
        If String.IsNullOrEmpty(path) Then Throw New ManagementException("WMI_REPOSITORY is not set")
        If Not IO.File.Exists(path) Then Throw New ManagementException("Repository not found: " & path)
        Dim found As New ManagementObjectCollection
        Dim current As ManagementObject = Nothing
        For Each line As String In IO.File.ReadAllLines(path)
            line = line.Trim()
            If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                current = Nothing
                If String.Equals(line.Substring(1, line.Length - 2), className, StringComparison.OrdinalIgnoreCase) Then
                    current = New ManagementObject
                    found.Add(current)
                End If
            ElseIf current IsNot Nothing AndAlso line.Contains("=") Then
                Dim pair As String() = line.Split({"="c}, 2)
                Dim value As String = pair(1).Trim()
                If value.StartsWith("{") AndAlso value.EndsWith("}") Then
                    current.Properties(pair(0).Trim()) = Array.ConvertAll(value.Substring(1, value.Length - 2).Split(","c), Function(s) s.Trim())
                Else
                    current.Properties(pair(0).Trim()) = value
                End If
            End If
        Next
        Return found
    End Function
End Class

Public Class ManagementObjectCollection
    Inherits Collections.Generic.List(Of ManagementObject)
End Class

Public Class ManagementObject
    Friend ReadOnly Properties As New Collections.Generic.Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

    Default Public ReadOnly Property Item(propertyName As String) As Object
        Get
            Dim value As Object = Nothing
            Properties.TryGetValue(propertyName, value)
            Return value
        End Get
    End Property
End Class

Public Class ManagementException
    Inherits Exception

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class
