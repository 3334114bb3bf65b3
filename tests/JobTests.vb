Imports System.Data.OleDb
Imports System.Reflection
Imports System.Windows.Forms
Imports IDApplication001

' Each test makes a stand-in book in a temp folder: book.indb with ch1.indd (logo.eps, photo.tif and
' gone.eps, whose file is missing) and ch2.indd (logo copy.eps, which holds logo.eps's bytes, and map.eps).
Public Class JobTests
    Implements IDisposable

    ''' <summary>
    ''' A fresh Guid gives each test instance its own temp tree, so tests never see each other's
    ''' files; Dispose deletes the whole tree.
    ''' </summary>
    Private ReadOnly root As String = Path.Combine(Path.GetTempPath(), "IDApplication001.Tests." & Guid.NewGuid().ToString("N"))
    Private ReadOnly bookFolder As String = Path.Combine(root, "book")
    Private ReadOnly outFolder As String = Path.Combine(root, "out")
    Private ReadOnly newFolder As String = Path.Combine(outFolder, "newbook")
    ''' <summary>
    ''' The tests expect relinked illustrations in this Links folder inside the new book's folder,
    ''' which lies under the folder typed into Form1.
    ''' </summary>
    Private ReadOnly links As String = Path.Combine(newFolder, "Links")

    Public Sub New()
        Directory.CreateDirectory(bookFolder)
        Directory.CreateDirectory(Path.Combine(root, "home", "Desktop"))
        File.WriteAllText(InBook("logo.eps"), "%!PS logo")
        ' logo copy.eps gets the same bytes as logo.eps, so the run treats both as one
        ' illustration and keeps a single file for them.
        File.WriteAllText(InBook("logo copy.eps"), "%!PS logo")
        File.WriteAllText(InBook("map.eps"), "%!PS map")
        File.WriteAllText(InBook("photo.tif"), "TIFF")
        ' gone.eps is listed but never written, so this link points at a missing file.
        File.WriteAllLines(InBook("ch1.indd"), {InBook("logo.eps"), InBook("photo.tif"), InBook("gone.eps")})
        File.WriteAllLines(InBook("ch2.indd"), {InBook("logo copy.eps"), InBook("map.eps")})
        File.WriteAllLines(InBook("book.indb"), {InBook("ch1.indd"), InBook("ch2.indd")})
        Environment.SetEnvironmentVariable("INDESIGN_BOOKS", InBook("book.indb"))
        ' Mono reads HOME once at start, but looks at XDG_DESKTOP_DIR each time.
        Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", Path.Combine(root, "home", "Desktop"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Setting the default instance to Nothing disposes Form1, so the next test's access builds
        ' a new form.
        Global.IDApplication001.My.MyProject.Forms.Form1 = Nothing
        Directory.Delete(root, True)
    End Sub

    Private Function InBook(ByVal name As String) As String
        Return Path.Combine(bookFolder, name)
    End Function

    ' Runs action while a timer closes each message box it shows, and returns their texts.
    Private Shared Function MessagesOf(ByVal action As Action) As List(Of String)
        Dim messages As New List(Of String)
        ' A Windows Forms timer ticks on the UI thread, which the modal message box loop keeps
        ' pumping, so the handler runs while a box is up.
        Dim closer As New Timer With {.Interval = 100}
        AddHandler closer.Tick,
            Sub()
                ' ToList copies OpenForms first, since closing a form inside the loop changes that
                ' collection.
                For Each box As Form In Application.OpenForms.Cast(Of Form)().ToList()
                    Dim text As FieldInfo = box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                    ' Only forms with a private msgbox_text field are taken as message boxes;
                    ' Form1 and other forms are left open.
                    If text Is Nothing Then Continue For
                    messages.Add(CStr(text.GetValue(box)))
                    box.Close()
                Next
            End Sub
        closer.Start()
        action()
        closer.Dispose()
        Return messages
    End Function

    Private Function RunButton() As List(Of String)
        Dim main As Form1 = Global.IDApplication001.My.MyProject.Forms.Form1
        main.Show()
        main.FolderText.Text = outFolder
        main.BookNameText.Text = "newbook"
        ' PerformClick runs RunButton_Click synchronously and returns once every message box it
        ' showed has been closed by the timer.
        Return MessagesOf(AddressOf main.RunButton.PerformClick)
    End Function

    <Fact>
    Public Sub StartOpensForm1()
        Dim opened As New List(Of String)
        ' Each tick records and closes every open form; closing Form1 ends Application.Run, so
        ' opened lists the forms seen until then.
        Dim closer As New Timer With {.Interval = 200}
        AddHandler closer.Tick,
            Sub()
                For Each shown As Form In Application.OpenForms.Cast(Of Form)().ToList()
                    opened.Add(shown.GetType().Name)
                    shown.Close()
                Next
            End Sub
        closer.Start()
        Global.IDApplication001.My.MyProject.Application.Run(New String() {})
        closer.Dispose()
        Assert.Equal({"Form1"}, opened)
    End Sub

    <Fact>
    Public Sub RunButtonCopiesTheBookAndRelinksItsIllustrations()
        ' The originals are read before the run so that the later checks can prove the source
        ' documents were left unchanged.
        Dim source As String() = {File.ReadAllText(InBook("ch1.indd")), File.ReadAllText(InBook("ch2.indd"))}

        Assert.Equal({"ブックのコピー、イラストを再リンクしました"}, RunButton())

        Dim copy As String = Path.Combine(newFolder, "ch1.indd"), copy2 As String = Path.Combine(newFolder, "ch2.indd")
        Assert.Equal({copy, copy2}, File.ReadAllLines(Path.Combine(newFolder, "newbook.indb")))
        ' logo copy.eps does not get its own file because its bytes match logo.eps, so Links holds
        ' just two files.
        Assert.Equal({"logo.eps", "map.eps"}, Directory.GetFiles(links).Select(AddressOf Path.GetFileName).OrderBy(Function(name) name))
        ' In ch1 only logo.eps is relinked; photo.tif, which is not an EPS, and gone.eps, whose
        ' file is missing, keep their original links.
        Assert.Equal({Path.Combine(links, "logo.eps"), InBook("photo.tif"), InBook("gone.eps")}, File.ReadAllLines(copy))
        ' ch2's logo copy.eps is relinked to the single Links\logo.eps.
        Assert.Equal({Path.Combine(links, "logo.eps"), Path.Combine(links, "map.eps")}, File.ReadAllLines(copy2))
        Assert.Equal(source, {File.ReadAllText(InBook("ch1.indd")), File.ReadAllText(InBook("ch2.indd"))})
        ' The log starts with a line break and has one doc,name,rename line per relinked EPS, with
        ' names given without extension; gone.eps gets no line.
        Assert.Equal(vbCrLf & "ch1,logo,logo" & vbCrLf & "ch2,logo copy,logo" & vbCrLf & "ch2,map,map",
                     Global.IDApplication001.My.MyProject.Forms.Form1.csvtext.Text)
        ' The run's temporary _hldb database, named with the current DateString, must be deleted
        ' by the time the run ends.
        Assert.False(File.Exists(Path.GetFullPath(Path.GetTempPath() & "\_hldb" & DateString & ".mdb")))
    End Sub

    <Fact>
    Public Sub SaveButtonAppendsTheLogToIDExportOnTheDesktop()
        Dim main As Form1 = Global.IDApplication001.My.MyProject.Forms.Form1
        main.Show()
        main.csvtext.Text = "ch1,logo,logo"
        main.SaveButton.PerformClick()
        main.csvtext.Text = "ch2,map,map"
        ' Each click appends, so the two saves leave both lines, in order, in IDExport.csv on the
        ' desktop that XDG_DESKTOP_DIR points at.
        main.SaveButton.PerformClick()

        Assert.Equal({"ch1,logo,logo", "ch2,map,map"}, File.ReadAllLines(Path.Combine(root, "home", "Desktop", "IDExport.csv")))
    End Sub

    <Fact>
    Public Sub AnotherFileOfTheSameNameInLinksStopsTheRun()
        Directory.CreateDirectory(links)
        ' A different file already named logo.eps in Links clashes with the book's logo.eps.
        File.WriteAllText(Path.Combine(links, "logo.eps"), "%!PS another logo")

        ' The clash is reported in one message naming the illustration and ch1, and the run stops.
        Assert.Equal({"･logoと内容の異なる同名のデータが存在します。 * 対象ドキュメント:ch1," & vbCrLf}, RunButton())

        ' The run stops before the new book file is made, and the clashing file is not
        ' overwritten.
        Assert.False(File.Exists(Path.Combine(newFolder, "newbook.indb")))
        Assert.Equal("%!PS another logo", File.ReadAllText(Path.Combine(links, "logo.eps")))
    End Sub

    <Fact>
    Public Sub ASecondRunUnderTheSameNameLeavesTheFirstCopy()
        RunButton()
        Dim first As String() = Directory.GetFiles(newFolder, "*", SearchOption.AllDirectories).Select(AddressOf File.ReadAllText).ToArray()

        ' The second run finds the newbook folder already present and refuses to build the book.
        Assert.Equal({"ブックの作成ができません" & vbCrLf & "同名のフォルダが存在しています"}, RunButton())

        ' Every file of the first copy keeps its contents, compared in directory listing order.
        Assert.Equal(first, Directory.GetFiles(newFolder, "*", SearchOption.AllDirectories).Select(AddressOf File.ReadAllText).ToArray())
    End Sub

    <Fact>
    Public Sub ANameHoldingTheLastKeptNameIsMarkedAsItsCopy()
        Dim database As String = Path.Combine(root, "rule.mdb")
        Assert.True(Create_mdb(database))
        Dim connection As New OleDbConnection With {.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & database}
        Dim cmd As New OleDbCommand With {.Connection = connection}, cmd2 As New OleDbCommand With {.Connection = connection}
        connection.Open()
        ' logo copy is inserted before logo, so the marking cannot depend on a copy coming after
        ' its original.
        For Each row As String() In {New String() {"logo copy", "A1"}, New String() {"logo", "A1"}, New String() {"map", "B2"}, New String() {"map old", "C3"}}
            cmd.Parameters.AddWithValue("@name", row(0))
            cmd.Parameters.AddWithValue("@hash", row(1))
            ' The two ? marks take the name and the hash by position.
            Assert.True(OleSQLCmd(cmd, "INSERT INTO illust (doc, name, hash, path, rename, flag) VALUES ('ch1', ?, ?, '', '', false)"))
            ' Clearing after each row keeps the next row's values in the first two positions.
            cmd.Parameters.Clear()
        Next

        Remove_copyillustname(cmd, cmd2)

        cmd.CommandText = "SELECT name, rename, flag FROM illust ORDER BY name"
        Dim reader As OleDbDataReader = cmd.ExecuteReader()
        Dim rows As New List(Of String)
        While reader.Read()
            rows.Add(reader("name") & "|" & reader("rename") & "|" & CBool(reader("flag")))
        End While
        reader.Close()
        connection.Close()
        ' Unmarked names keep their own name as rename; logo copy, which holds logo and shares its
        ' hash A1, gets rename logo and flag True, while map old holds map too but stays unmarked,
        ' its hash C3 differing from map's B2.
        Assert.Equal({"logo|logo|False", "logo copy|logo|True", "map|map|False", "map old|map old|False"}, rows)
    End Sub
End Class
