''' <summary>
''' Stand-in for one WMI instance: its properties by name. A property that the instance lacks is
''' Nothing.
''' </summary>
Public Class ManagementObject
    Friend ReadOnly Properties As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Default Public ReadOnly Property Item(ByVal propertyName As String) As Object
        Get
            Dim strValue As String = Nothing
            Properties.TryGetValue(propertyName, strValue)
            Return strValue
        End Get
    End Property
End Class
