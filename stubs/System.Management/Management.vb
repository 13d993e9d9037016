' Stand-in for WMI's System.Management, with only the members that the kicker calls. The class
' Win32_OperatingSystem has one instance, which describes the running system; any other has none.

''' <summary>
''' A WMI class, named by its path.
''' </summary>
Public Class ManagementClass
    Private ReadOnly path As String

    Public Sub New(ByVal path As String)
        Me.path = path
    End Sub

    Public Function GetInstances() As List(Of ManagementObject)
        Dim instances As New List(Of ManagementObject)
        If path = "Win32_OperatingSystem" Then
            Dim os As New ManagementObject()
            os.properties("Version") = Environment.OSVersion.Version.ToString()
            os.properties("Caption") = Runtime.InteropServices.RuntimeInformation.OSDescription
            instances.Add(os)
        End If
        Return instances
    End Function
End Class

''' <summary>
''' An instance of a WMI class, whose properties are read by name.
''' </summary>
Public Class ManagementObject
    Friend ReadOnly properties As New Dictionary(Of String, Object)

    Default Public ReadOnly Property Item(ByVal propertyName As String) As Object
        Get
            Return properties(propertyName)
        End Get
    End Property
End Class
