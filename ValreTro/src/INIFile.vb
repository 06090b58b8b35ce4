Imports System.IO
Imports System.Text

''' <summary>
''' Represents an Windows (Win16/Win32/WinCE) INI file.
''' </summary>
''' <remarks>
''' Lines beginning with a semicolon (;) are comments.<br/>
''' All other lines are key/value pairs.
''' </remarks>
Public Class INIFile

    ''' <summary>
    ''' Field initializers run before the constructor body, so the constructors that take a file
    ''' always parse with these defaults; set other delimiters, then call LoadFile again to
    ''' reparse.
    ''' </summary>
    Public SectionOpenChar As Char = "["c
    Public SectionCloseChar As Char = "]"c
    Public NameValueDelimChar As Char = "="c
    Public CommentChar As Char = ";"c
    Public File As FileInfo
    ''' <summary>
    ''' Kept in file order; Contents writes sections in list order.
    ''' </summary>
    Public Sections As New List(Of Section)

#Region "Constructors"

    ''' <summary>
    ''' Initializes an empty INI File.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Initializes an INI File from the specified file.
    ''' </summary>
    ''' <param name="File"><see cref="FileInfo" /> to open</param>
    Public Sub New(ByVal File As FileInfo)
        LoadFile(File)
    End Sub

    ''' <summary>
    ''' Initializes an INI File from the specified file.
    ''' </summary>
    ''' <param name="FileName">File to open</param>
    Public Sub New(ByVal FileName As String)
        LoadFile(FileName)
    End Sub

#End Region
#Region "Load / Save"

    ''' <summary>
    ''' Loads the current <see cref="File" />.
    ''' </summary>
    ''' <exception cref="FileNotSpecifiedException">Thrown if <see cref="File"/> is null</exception>
    Public Sub LoadFile()
        If File Is Nothing Then Throw New FileNotSpecifiedException
        LoadFile(File)
    End Sub

    ''' <summary>
    ''' Loads the specified file into the INI File.
    ''' </summary>
    ''' <param name="FileName">File to open</param>
    Public Sub LoadFile(ByVal FileName As String)
        If String.IsNullOrEmpty(FileName) Then
            LoadFile()
        Else
            LoadFile(New FileInfo(FileName))
        End If
    End Sub

    ''' <summary>
    ''' Loads the specified file into the INI File.
    ''' </summary>
    ''' <param name="File"><see cref="FileInfo" /> to open</param>
    Public Sub LoadFile(ByVal File As FileInfo)
        ' Nothing reloads the current File, or throws FileNotSpecifiedException when none is
        ' set.
        If File Is Nothing Then
            LoadFile()
        Else
            ' File is set before reading, so after a failed read it already points at the new
            ' file.
            Me.File = File
            Dim c As String
            ' OpenText throws FileNotFoundException for a missing file and reads the text as
            ' UTF-8.
            Using sr As StreamReader = File.OpenText
                c = sr.ReadToEnd
                sr.Close()
            End Using
            Contents = c
        End If
    End Sub

    ''' <summary>
    ''' Saves the current <see cref="File" />.
    ''' </summary>
    ''' <exception cref="FileNotSpecifiedException">Thrown if <see cref="File"/> is null</exception>
    Public Sub SaveFile()
        If File Is Nothing Then Throw New FileNotSpecifiedException
        SaveFile(File)
    End Sub

    ''' <summary>
    ''' Saves the INI File to the specified file.
    ''' </summary>
    ''' <param name="FileName">File to open</param>
    Public Sub SaveFile(ByVal FileName As String)
        If String.IsNullOrEmpty(FileName) Then
            SaveFile()
        Else
            SaveFile(New FileInfo(FileName))
        End If
    End Sub

    ''' <summary>
    ''' Saves the INI File to the specified file.
    ''' </summary>
    ''' <param name="File"><see cref="FileInfo" /> to save to</param>
    Public Sub SaveFile(ByVal File As FileInfo)
        ' Nothing saves to the current File, or throws FileNotSpecifiedException when none is
        ' set.
        If File Is Nothing Then
            SaveFile()
        Else
            Me.File = File
            ' CreateText creates or overwrites the file and writes UTF-8.
            Using sw As StreamWriter = File.CreateText
                sw.Write(Contents)
                sw.Flush()
                sw.Close()
            End Using
        End If
    End Sub

#End Region
#Region "Finders"

    ''' <summary>
    ''' Finds a section by name and returns the first occurance.
    ''' </summary>
    ''' <param name="SectionName">Name of the section to locate</param>
    ''' <returns>A <see cref="Section" /> containing the requested data</returns>
    Public Function FindSection(ByVal SectionName As String) As Section
        For Each s As Section In Sections
            ' A section whose Name is Nothing matches only a Nothing SectionName, and a Nothing
            ' SectionName matches no other.
            If s.Name Is Nothing Then
                If SectionName Is Nothing Then
                    Return s
                End If
            ElseIf SectionName IsNot Nothing AndAlso s.Name.ToLower = SectionName.ToLower Then
                Return s
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Finds a key by name in the specified section.
    ''' </summary>
    ''' <param name="SectionName">Name of the section to locate</param>
    ''' <param name="KeyName">Name of the key to locate</param>
    ''' <returns>A <see cref="Key" /> containing the requested data</returns>
    Public Function FindKey(ByVal SectionName As String, ByVal KeyName As String) As Key
        Dim s As Section
        s = FindSection(SectionName)
        If s IsNot Nothing Then Return s.FindKey(KeyName) Else Return Nothing
    End Function

#End Region
#Region "Get / SetValue"

    ''' <summary>
    ''' Gets the value of the specified key.
    ''' </summary>
    ''' <param name="SectionName">Name of the section to locate</param>
    ''' <param name="KeyName">Name of the key to locate</param>
    ''' <returns>Value of the key</returns>
    Public Function GetValue(ByVal SectionName As String, ByVal KeyName As String) As String
        Dim k As Key
        k = FindKey(SectionName, KeyName)
        ' Returns Nothing both for a missing key and for a key read from a line without a
        ' delimiter.
        If k IsNot Nothing Then Return k.Value Else Return Nothing
    End Function

    ''' <summary>
    ''' Gets the value of the specified key.
    ''' </summary>
    ''' <param name="SectionName">Name of the section to locate</param>
    ''' <param name="KeyName">Name of the key to locate</param>
    ''' <param name="FileName">File to read</param>
    ''' <returns>Value of the key</returns>
    ''' <exception cref="FileNotFoundException">Thrown if the specified file doesn't exist</exception>
    Public Shared Function GetValue(ByVal SectionName As String, ByVal KeyName As String, ByVal FileName As String) As String
        ' The file must exist; an empty FileName throws FileNotSpecifiedException because no
        ' File is set yet.
        Dim f As New INIFile(FileName)
        Return f.GetValue(SectionName, KeyName)
    End Function

    ''' <summary>
    ''' Sets the specified key's value.
    ''' </summary>
    ''' <param name="SectionName">Name of the section to locate</param>
    ''' <param name="KeyName">Name of the key to locate</param>
    ''' <param name="Value">Value to set</param>
    ''' <remarks>
    ''' If the specified section or key is not found, it will be created.
    ''' </remarks>
    Public Sub SetValue(ByVal SectionName As String, ByVal KeyName As String, ByVal Value As String)
        ' An empty or Nothing key name is rejected before any section is created.
        If String.IsNullOrEmpty(KeyName) Then Throw New KeyNotFoundException(Nothing)


        Dim s As Section
        Try
            s = FindSection(SectionName)
        Catch e As SectionNotFoundException
            s = New Section(SectionName)
            Sections.Add(s)
        End Try
        ' A missing section is created and appended after all existing ones.
        If s Is Nothing Then
            s = New Section(SectionName)
            Sections.Add(s)
        End If

        Dim k As Key
        Try
            k = s.FindKey(KeyName)
        Catch e As KeyNotFoundException
            k = New Key
            k.Name = KeyName
            s.Keys.Add(k)
        End Try
        ' A key not found is appended to the end of its section.
        If k Is Nothing Then
            k = New Key
            k.Name = KeyName
            s.Keys.Add(k)
        End If
        k.Value = Value
    End Sub

    ''' <summary>
    ''' Sets the specified key's value.
    ''' </summary>
    ''' <param name="SectionName">Name of the section to locate</param>
    ''' <param name="KeyName">Name of the key to locate</param>
    ''' <param name="Value">Value to set</param>
    ''' <param name="FileName">File to save</param>
    ''' <exception cref="FileNotFoundException">Thrown if the specified file doesn't exist</exception>
    ''' <remarks>
    ''' If the specified section or key is not found, it will be created.
    ''' </remarks>
    Public Shared Sub SetValue(ByVal SectionName As String, ByVal KeyName As String, ByVal Value As String, ByVal FileName As String)
        ' Each shared helper loads the file, changes one item and writes the whole file back
        ' through Contents, so comments are kept but spacing and blank lines are normalised.
        Dim f As New INIFile(FileName)
        f.SetValue(SectionName, KeyName, Value)
        f.SaveFile()
    End Sub

#End Region
#Region "Delete"

    ''' <summary>
    ''' Deletes the first occurance of the specified section.
    ''' </summary>
    ''' <param name="SectionName">Section to delete</param>
    Public Sub DeleteSection(ByVal SectionName As String)
        Dim s As Section
        s = FindSection(SectionName)
        ' Only the first matching section is removed; later ones of the same name stay.
        If s IsNot Nothing Then Sections.Remove(s)
    End Sub

    ''' <summary>
    ''' Deletes the first occurance of the specified section.
    ''' </summary>
    ''' <param name="SectionName">Section to delete</param>
    ''' <param name="FileName">INI file to modify</param>
    ''' <exception cref="FileNotFoundException">Thrown if the specified file doesn't exist</exception>
    Public Shared Sub DeleteSection(ByVal SectionName As String, ByVal FileName As String)
        Dim f As New INIFile(FileName)
        f.DeleteSection(SectionName)
        f.SaveFile()
    End Sub

    ''' <summary>
    ''' Deletes the first occurance of the specified key.
    ''' </summary>
    ''' <param name="SectionName">Section containing the key</param>
    ''' <param name="KeyName">Key to delete</param>
    Public Sub DeleteKey(ByVal SectionName As String, ByVal KeyName As String)
        Dim s As Section
        s = FindSection(SectionName)
        If s IsNot Nothing Then
            Dim k As Key
            k = s.FindKey(KeyName)
            If k IsNot Nothing Then s.Keys.Remove(k)
        End If
    End Sub

    ''' <summary>
    ''' Deletes the first occurance of the specified key.
    ''' </summary>
    ''' <param name="SectionName">Section containing the key</param>
    ''' <param name="KeyName">Key to delete</param>
    ''' <param name="FileName">INI file to modify</param>
    ''' <exception cref="FileNotFoundException">Thrown if the specified file doesn't exist</exception>
    Public Shared Sub DeleteKey(ByVal SectionName As String, ByVal KeyName As String, ByVal FileName As String)
        Dim f As New INIFile(FileName)
        f.DeleteKey(SectionName, KeyName)
        f.SaveFile()
    End Sub

#End Region
#Region "Rename"

    ''' <summary>
    ''' Renames the first occurance of the specified section.
    ''' </summary>
    ''' <param name="SectionName">Section to rename</param>
    ''' <param name="NewName">New section name</param>
    Public Sub RenameSection(ByVal SectionName As String, ByVal NewName As String)
        Dim s As Section
        s = FindSection(SectionName)
        If s IsNot Nothing Then
            ' A Nothing NewName makes this the header-less section, moved to the front because
            ' only the first section survives a save without a header; an existing header-less
            ' first section absorbs its keys instead.
            If NewName Is Nothing Then
                If Sections(0).Name IsNot Nothing Then
                    Sections.Remove(s)
                    Sections.Insert(0, s)
                    s.Name = Nothing
                Else
                    Sections(0).Keys.AddRange(s.Keys)
                    Sections.Remove(s)
                End If
            Else
                s.Name = NewName
            End If
        End If
    End Sub

    ''' <summary>
    ''' Renames the first occurance of the specified section.
    ''' </summary>
    ''' <param name="SectionName">Section to rename</param>
    ''' <param name="NewName">New section name</param>
    ''' <param name="FileName">INI file to modify</param>
    ''' <exception cref="FileNotFoundException">Thrown if the specified file doesn't exist</exception>
    Public Shared Sub RenameSection(ByVal SectionName As String, ByVal NewName As String, ByVal FileName As String)
        Dim f As New INIFile(FileName)
        f.RenameSection(SectionName, NewName)
        f.SaveFile()
    End Sub

    ''' <summary>
    ''' Renames the first occurance of the specified key.
    ''' </summary>
    ''' <param name="SectionName">Section containing the key</param>
    ''' <param name="KeyName">Key to rename</param>
    ''' <param name="NewName">New key name</param>
    Public Sub RenameKey(ByVal SectionName As String, ByVal KeyName As String, ByVal NewName As String)
        Dim k As Key
        k = FindKey(SectionName, KeyName)
        ' Only the first match is renamed; the new name is not checked against existing keys.
        If k IsNot Nothing Then k.Name = NewName
    End Sub

    ''' <summary>
    ''' Renames the first occurance of the specified key.
    ''' </summary>
    ''' <param name="SectionName">Section containing the key</param>
    ''' <param name="KeyName">Key to rename</param>
    ''' <param name="NewName">New key name</param>
    ''' <param name="FileName">INI file to modify</param>
    ''' <exception cref="FileNotFoundException">Thrown if the specified file doesn't exist</exception>
    Public Shared Sub RenameKey(ByVal SectionName As String, ByVal KeyName As String, ByVal NewName As String, ByVal FileName As String)
        Dim f As New INIFile(FileName)
        f.RenameKey(SectionName, KeyName, NewName)
        f.SaveFile()
    End Sub

#End Region

    Public Property Contents() As String
        Get
            Dim sb As New StringBuilder
            For Each s As Section In Sections
                ' A section whose Name is Nothing is written without a header, so it reads
                ' back the same only when it comes first; elsewhere its keys join the section
                ' above.
                If s.Name IsNot Nothing Then sb.AppendLine(SectionOpenChar & s.Name & SectionCloseChar)

                For Each k As Key In s.Keys
                    If k.IsComment Then
                        sb.AppendLine(CommentChar & k.Value)
                    Else
                        ' A key with value Nothing is written as "name=", so after a save and
                        ' reload its value is an empty string.
                        sb.AppendLine(k.Name & NameValueDelimChar & k.Value)
                    End If
                Next

                ' A blank line follows every section; the parser skips blank lines, so they do
                ' not build up over repeated saves.
                sb.AppendLine()
            Next
            Return sb.ToString
        End Get
        Set(ByVal value As String)
            ' Sections are cleared first, so Nothing or an empty string leaves no sections.
            Sections.Clear()
            If String.IsNullOrEmpty(value) Then Exit Property


            Using sr As New StringReader(value)
                ' value is not empty here, so the first ReadLine returns a line, not Nothing.
                Dim line As String = sr.ReadLine.Trim
                Dim SectionLine As String = line.Trim
                Dim s As Section = Nothing
                Do
                    ' Each line is trimmed before parsing: indentation is ignored, blank lines
                    ' are dropped, and spaces around the delimiter stay, so "a = b" gives key
                    ' "a " and value " b".
                    SectionLine = line.Trim
                    If SectionLine.Length > 0 Then
                        Dim f As String = SectionLine.Substring(0, 1)
                        If f = SectionOpenChar Then
                            If SectionLine.Contains(SectionCloseChar) Then
                                ' The name runs from after the opening char to the first
                                ' closing char, so "[Main] x" gives "Main"; without a closing
                                ' char the rest of the line is used, so "[Main" also gives
                                ' "Main".
                                s = New Section(SectionLine.Substring(1, SectionLine.IndexOf(SectionCloseChar) - 1))
                            Else
                                s = New Section(SectionLine.Substring(1, SectionLine.Length - 1))
                            End If
                            Sections.Add(s)
                        ElseIf f = CommentChar Then
                            ' A comment before any section goes into a new section from the
                            ' parameterless constructor; the stored text excludes the comment
                            ' char.
                            If s Is Nothing Then
                                s = New Section
                                Sections.Add(s)
                            End If
                            s.Keys.Add(New Key(SectionLine.Substring(1)))
                        Else
                            Dim k As String
                            Dim v As String
                            If SectionLine.Contains(NameValueDelimChar) Then
                                ' Splits at the first delimiter, so "a=b=c" gives key "a" and
                                ' value "b=c". A line without one becomes a key whose value is
                                ' Nothing.
                                k = SectionLine.Substring(0, SectionLine.IndexOf(NameValueDelimChar))
                                v = SectionLine.Substring(k.Length + 1)
                            Else
                                k = SectionLine
                                v = Nothing
                            End If
                            ' Keys before any section header go into a section named Nothing,
                            ' which Contents writes without a header line.
                            If s Is Nothing Then
                                s = New Section(Nothing)
                                Sections.Add(s)
                            End If
                            s.Keys.Add(New Key(k, v))
                        End If
                    End If
                    line = sr.ReadLine()
                Loop Until line Is Nothing
                sr.Close()
            End Using
        End Set
    End Property
End Class
