' Stand-in for System.Management (WMI), which Mono implements only as NotImplementedException:
' ManagementObjectSearcher answers "Select * from Win32_Processor" with the machine's core count.
Namespace System.Management
    Public Class ManagementBaseObject
        Private ReadOnly properties As Collections.Generic.Dictionary(Of String, Object)

        Public Sub New(values As Collections.Generic.Dictionary(Of String, Object))
            properties = values
        End Sub

        Default Public ReadOnly Property Item(propertyName As String) As Object
            Get
                Return properties(propertyName)
            End Get
        End Property
    End Class

    Public Class ManagementObjectSearcher
        Private ReadOnly query As String

        Public Sub New(queryString As String)
            query = queryString
        End Sub

        ''' <summary>One object per processor package; here one package holding every core.</summary>
        Public Function [Get]() As Collections.Generic.List(Of ManagementBaseObject)
            If Not query.Trim().ToLowerInvariant().EndsWith("from win32_processor") Then Throw New NotSupportedException("WMI query: " & query)
            Return New Collections.Generic.List(Of ManagementBaseObject) From {
                New ManagementBaseObject(New Collections.Generic.Dictionary(Of String, Object) From {{"NumberOfCores", CUInt(Environment.ProcessorCount)}})}
        End Function
    End Class
End Namespace
