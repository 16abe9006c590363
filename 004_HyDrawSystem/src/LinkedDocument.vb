Option Strict On
Option Explicit On
''' <summary>
''' One linked file as shown in the grid: a bare file name, a free-text description and the folder
''' it lives in, all stored as given without checks.
''' </summary>
Public Class LinkedDocument
    Private DocFileName As String
    Private DocDescription As String
    Private DocPath As String

    ''' <summary>
    ''' Leaves all three values Nothing until the properties are set.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(ByVal FileName As String, ByVal Description As String, ByVal FilePath As String)
        DocFileName = FileName
        DocDescription = Description
        DocPath = FilePath
    End Sub

    Public Property FileName() As String
        Get
            Return DocFileName
        End Get
        Set(ByVal value As String)
            DocFileName = value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return DocDescription
        End Get
        Set(ByVal value As String)
            DocDescription = value
        End Set
    End Property

    Public Property FolderPath As String
        Get
            Return DocPath
        End Get
        Set(value As String)
            DocPath = value
        End Set
    End Property
    ''' <summary>
    ''' Joins FolderPath and FileName, adding a backslash only when the folder does not already end
    ''' in a slash or backslash. For example, "C:\Docs" with "a.pdf" gives "C:\Docs\a.pdf", and
    ''' "C:\Docs\" gives the same. FolderPath must be set first because EndsWith is called on it,
    ''' and an empty folder yields "\a.pdf".
    ''' </summary>
    Public ReadOnly Property FullFileName As String
        Get
            If DocPath.EndsWith("/") Then
                Return DocPath & FileName
            ElseIf DocPath.EndsWith("\") Then
                Return DocPath & FileName
            Else
                Return DocPath & "\" & FileName
            End If
        End Get
    End Property
End Class
