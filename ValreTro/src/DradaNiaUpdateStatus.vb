''' <summary>
''' Carries four text fields of one update, marshalled by reference across application domains.
''' </summary>
Public Class DradaNiaUpdateStatus
    Inherits MarshalByRefObject
    Public ProgramName As String
    Public UpdateName As String
    Public Version As String
    Public Status As String
End Class
