''' <summary>
''' Models INI-style data in memory: a Section holds an ordered list of Key entries, each either a
''' name/value pair or a comment line kept in Value with IsComment set. FindKey walks a section's
''' keys in order, compares names without regard to case, and returns the first match or Nothing.
''' Three exception types carry messages for a missing section, a missing key, or an unspecified INI
''' file.
''' </summary>
Public Class Section

    Public Keys As New System.Collections.Generic.List(Of Key)
    Public Name As String

    Public Sub New()

    End Sub

    Public Sub New(ByVal SectionName As String)
        Name = SectionName
    End Sub

    Public Function FindKey(ByVal KeyName As String) As Key
        For Each k As Key In Keys
            ' Comment entries made by the one-argument constructor leave Name as Nothing, so this
            ' check skips them and FindKey never returns a comment.
            If k.Name IsNot Nothing Then
                If k.Name.ToLower = KeyName.ToLower Then
                    Return k
                End If
            End If
        Next
        ' Reached when no key matches, including when the list is empty.
        Return Nothing
    End Function

End Class

Public Class Key
    Public Name As String
    Public Value As String
    Public IsComment As Boolean

    Public Sub New(ByVal KeyName As String, ByVal Value As String)
        Name = KeyName
        Me.Value = Value
        IsComment = False
    End Sub

    Public Sub New(ByVal Comment As String)
        Me.Value = Comment
        IsComment = True
    End Sub

    Public Sub New()

    End Sub
End Class

Friend Class SectionNotFoundException
    Inherits Exception
    Public Sub New(ByVal SectionName As String)
        MyBase.New("The section '" & SectionName & "' was not found.")
    End Sub
End Class

Friend Class KeyNotFoundException
    Inherits Exception
    Public Sub New(ByVal KeyName As String)
        MyBase.New("The key '" & KeyName & "' was not found.")
    End Sub
End Class

Friend Class FileNotSpecifiedException
    Inherits Exception
    Public Sub New()
        MyBase.New("No INI file was specified.")
    End Sub
End Class
