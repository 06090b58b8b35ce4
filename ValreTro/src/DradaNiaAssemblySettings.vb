Imports System.Reflection
Imports System.Xml
Imports System.Configuration
Imports System.ComponentModel.Design
Imports System.Diagnostics

''' <summary>
''' Provides data on assembly related setup.
'''
''' Example:
'''
''' &lt;code&gt;
'''     Dim config As New DradaNiaAssemblySettings
'''     Dim BaseUrl As String = config("BaseUrl")
'''
''' &lt;/code&gt;
'''
'''
''' &lt;assemblySettings&gt;
''' &lt;add key="BaseUrl" value="http://updates.example/your-application"/&gt;
''' &lt;/assemblySettings&gt;
''' </summary>
''' <remarks>All of the functionality within is about obtaining values from a custom application configuration element.
'''
''' If you are using an application configuration, then this is a simle DictionaryEntry.Value
''' retrieval from the assemblySettings section.</remarks>
Class DradaNiaAssemblySettings

    Public Sub New()
        ' get the settings for the calling assembly
        Me.New(Assembly.GetCallingAssembly())
    End Sub

    Public Sub New(ByVal asm As Assembly)
        ' set out key/value pairs
        Me.settings = DradaNiaAssemblySettings.GetConfig(asm)
    End Sub

    Default Public ReadOnly Property Item(ByVal key As String) As String
        Get
            Dim value As String = Nothing

            If Not Me.settings Is Nothing Then
                Try
                    value = CStr(Me.settings(key))
                Catch
                End Try
            End If

            Return value
        End Get
    End Property

    Private settings As IDictionary

    ''' <summary>
    ''' Returns the current assemblies settings
    ''' </summary>
    Public Shared Function GetConfig() As IDictionary
        Return DradaNiaAssemblySettings.GetConfig(Assembly.GetCallingAssembly())
    End Function

    ''' <summary>
    ''' Returns another assemblys settings
    ''' </summary>
    Public Shared Function GetConfig(ByVal asm As Assembly) As IDictionary
        Try
            ' get the assembly location via code base path
            Dim configfile As String = asm.CodeBase & ".config"

            Dim configdoc As New XmlDocument
            Using reader As New XmlTextReader(configfile)
                reader.XmlResolver = Nothing
                configdoc.Load(reader)
            End Using

            Dim nodes As XmlNodeList
            Dim node As XmlNode
            nodes = configdoc.GetElementsByTagName("assemblySettings")

            For Each node In nodes
                If node.LocalName = "assemblySettings" Then
                    Dim dic As New DictionarySectionHandler
                    Return dic.Create(Nothing, Nothing, node)
                End If
            Next

        Catch ex As Exception
            Debug.Print(ex.Message)
        End Try

        Return Nothing

    End Function

End Class
