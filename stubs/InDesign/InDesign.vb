' Stand-in for InDesign CS2 (Japanese), the host program that Module001 drives through COM as
' "InDesign.Application.CS2_J". It is not InDesign: it keeps books and documents as plain text.
'  - a book file (.indb): the full path of one document a line, in book order;
'  - a document file (.indd): the path of one placed graphic's link a line; a .eps link is an EPS
'    graphic, any other an Image;
'  - INDESIGN_BOOKS: the books open when a stand-in is made, separated by Path.PathSeparator.
' Paths come back as clean full paths (Path.GetFullPath; under MONO_IOMAP=all a backslash is a
' separator).
Imports System.Collections.Generic
Imports System.IO
Imports System.Runtime.InteropServices

Namespace InDesign

    Public Enum idSaveOptions
        idNo
        idYes
    End Enum

    <ProgId("InDesign.Application.CS2_J")>
    Public Class Application
        Public ReadOnly Property Books As New Books

        Public Sub New()
            Dim openBooks As String = Environment.GetEnvironmentVariable("INDESIGN_BOOKS")
            If Not String.IsNullOrEmpty(openBooks) Then
                For Each bookPath As String In openBooks.Split(Path.PathSeparator)
                    Books.List.Add(New Book(Books, bookPath, File.ReadAllLines(Path.GetFullPath(bookPath))))
                Next
            End If
        End Sub

        ''' <summary>
        ''' Here showingWindow is ignored and the document is only read from its file, whereas
        ''' InDesign's Open uses showingWindow to decide whether a window appears.
        ''' </summary>
        Public Function Open(ByVal fullName As String, Optional ByVal showingWindow As Boolean = True) As Document
            Return New Document(fullName)
        End Function
    End Class

    Public Class Books
        Friend ReadOnly List As New List(Of Book)

        Default Public ReadOnly Property Item(ByVal index As Integer) As Book
            Get
                Return List(index - 1)
            End Get
        End Property

        Public Function Add(ByVal fullName As String) As Book
            Dim newBook As New Book(Me, fullName, New String() {})
            newBook.Save()
            List.Add(newBook)
            Return newBook
        End Function
    End Class

    Public Class Book
        Private ReadOnly openBooks As Books
        Private ReadOnly fullName As String
        Public ReadOnly Property BookContents As New BookContents
        ''' <summary>
        ''' These two settings are only stored and change nothing in this stub, unlike InDesign,
        ''' where they govern how the book's documents are converted and paginated.
        ''' </summary>
        Public Property AutomaticDocumentConversion As Boolean = True
        Public Property AutomaticPagination As Boolean = True

        Friend Sub New(ByVal openBooks As Books, ByVal fullName As String, ByVal documentPaths As String())
            Me.openBooks = openBooks
            Me.fullName = Path.GetFullPath(fullName)
            For Each documentPath As String In documentPaths
                If documentPath <> "" Then BookContents.Add(documentPath)
            Next
        End Sub

        Public ReadOnly Property FilePath As String
            Get
                Return Path.GetDirectoryName(fullName)
            End Get
        End Property

        Public Sub Save()
            File.WriteAllLines(fullName, BookContents.ConvertAll(Function(content) content.FullName))
        End Sub

        Public Sub Close(Optional ByVal saving As idSaveOptions = idSaveOptions.idNo)
            If saving = idSaveOptions.idYes Then Save()
            openBooks.List.Remove(Me)
        End Sub
    End Class

    Public Class BookContents
        Inherits List(Of BookContent)

        Public Overloads Function Add(ByVal fullName As String) As BookContent
            Dim content As New BookContent With {.FullName = Path.GetFullPath(fullName)}
            Add(content)
            Return content
        End Function
    End Class

    Public Class BookContent
        Public Property FullName As String
    End Class

    Public Class Document
        Private ReadOnly fullName As String
        Public ReadOnly Property AllGraphics As New Graphics

        Friend Sub New(ByVal fullName As String)
            Me.fullName = Path.GetFullPath(fullName)
            For Each linkPath As String In File.ReadAllLines(Me.fullName)
                If linkPath = "" Then Continue For
                If Path.GetExtension(linkPath).ToLowerInvariant() = ".eps" Then
                    AllGraphics.List.Add(New EPS(linkPath))
                Else
                    AllGraphics.List.Add(New Image(linkPath))
                End If
            Next
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Path.GetFileName(fullName)
            End Get
        End Property

        ''' <summary>
        ''' Without idYes, Close does nothing in this stub and the object stays usable, while
        ''' InDesign's Close closes the document.
        ''' </summary>
        Public Sub Close(Optional ByVal saving As idSaveOptions = idSaveOptions.idNo)
            If saving = idSaveOptions.idYes Then
                File.WriteAllLines(fullName, AllGraphics.List.ConvertAll(Function(placed) placed.itemLink.filePath))
            End If
        End Sub
    End Class

    Public Class Graphics
        Friend ReadOnly List As New List(Of Graphic)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As Graphic
            Get
                Return List(index - 1)
            End Get
        End Property
    End Class

    Public MustInherit Class Graphic
        Public ReadOnly Property itemLink As Link

        Protected Sub New(ByVal linkPath As String)
            itemLink = New Link(linkPath)
        End Sub
    End Class

    Public Class EPS
        Inherits Graphic

        Friend Sub New(ByVal linkPath As String)
            MyBase.New(linkPath)
        End Sub
    End Class

    Public Class Image
        Inherits Graphic

        Friend Sub New(ByVal linkPath As String)
            MyBase.New(linkPath)
        End Sub
    End Class

    Public Class Link
        Public ReadOnly Property filePath As String

        Friend Sub New(ByVal linkPath As String)
            filePath = Path.GetFullPath(linkPath)
        End Sub

        Public Sub relink(ByVal [to] As String)
            Dim target As String = Path.GetFullPath([to])
            If Not File.Exists(target) Then Throw New FileNotFoundException("The file to relink to does not exist.", target)
            _filePath = target
        End Sub

        ' The stand-in keeps nothing of the linked file, so there is nothing to refresh.
        Public Sub Update()
        End Sub
    End Class
End Namespace
