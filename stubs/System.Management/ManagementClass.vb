''' <summary>
''' Stand-in for WMI's ManagementClass. The instances of class X are read from X.txt in the working
''' folder, in the layout of "wmic path X get /format:list": Name=Value lines, with a blank line
''' between instances. A missing file gives no instances.
''' </summary>
Public Class ManagementClass
    Private ReadOnly m_strPath As String

    Public Sub New(ByVal path As String)
        m_strPath = path
    End Sub

    Public Function GetInstances() As List(Of ManagementObject)
        Dim instances As New List(Of ManagementObject)
        Dim strFile As String = m_strPath & ".txt"
        If Not IO.File.Exists(strFile) Then Return instances
        Dim current As ManagementObject = Nothing
        For Each strLine As String In IO.File.ReadAllLines(strFile)
            Dim nEqual As Integer = strLine.IndexOf("="c)
            If nEqual > 0 Then
                If current Is Nothing Then
                    current = New ManagementObject
                    instances.Add(current)
                End If
                current.Properties(strLine.Substring(0, nEqual).Trim()) = strLine.Substring(nEqual + 1).Trim()
            ElseIf strLine.Trim() = "" Then
                current = Nothing
            End If
        Next
        Return instances
    End Function
End Class
