' Copies an InDesign book and its placed EPS graphics into a new folder and relinks the graphics
' there, using a temporary Access database to hold one row per placed graphic. ReSet_Illust drives
' the steps in a fixed order: Get_IllustHashCode records each graphic's document, file name, MD5
' and path, and Remove_copyillustname groups rows that share a hash. Copy_illFile_ReLink copies
' the kept files into a Links folder, and Copy_INDDFile copies the documents into a new book. Then
' illust_ReLink points each graphic of the new book at a Links file, chosen by its stored rename
' value. Both OleDbCommand objects share one open connection, so the database must be filled
' before any later step reads it.
Option Strict Off
Option Explicit On
Imports ADOX
Imports System.Data.OleDb
Imports System.IO
Imports System.Security.Cryptography
Imports InDesign

Module Module001

    ''' <summary>
    ''' Needs at least one book open in InDesign, because it works on Books.Item(1). Each early exit
    ''' shows a message and returns, and the temporary database is deleted only when all steps
    ''' succeed.
    ''' </summary>
    Sub ReSet_Illust(ByVal FolderPath As String, ByVal BookName As String, ByVal FolderName As String)

        'CS2_J
        Dim appID As InDesign.Application = CreateObject("InDesign.Application.CS2_J")

        ' One connection is shared by two commands: WcnCom writes rows or holds the outer reader,
        ' while RcnCom runs nested reads or updates during that reader's loop.
        Dim hlDB As New OleDbConnection
        Dim WcnCom As New OleDbCommand
        Dim RcnCom As New OleDbCommand

        'Access(.mdb)ファイル生成
        Const cnstMDBFile As String = "\_hldb"
        ' The temporary database goes in the user's temp folder, and DateString is part of its
        ' name. Create_mdb deletes any file already at that path before creating it again.
        Dim ndbPath As String = System.IO.Path.GetTempPath & cnstMDBFile & DateString & ".mdb"
        If Create_mdb(ndbPath) = False Then
            MsgBox("一時ファイルの作成に失敗！")
            Exit Sub
        End If

        hlDB.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & ndbPath
        WcnCom.Connection = hlDB
        RcnCom.Connection = hlDB

        hlDB.Open()


        Dim Bookobj As InDesign.Book = appID.Books.Item(1)
        ' Every document of the original book is opened and scanned here, so the illust table is
        ' complete before duplicates are grouped in the next step.
        GetInfo_in_Book(appID, Bookobj, WcnCom)

        'イラスト名から'*'を除去
        Remove_copyillustname(WcnCom, RcnCom)

        '作成予定フォルダの確認
        If Not System.IO.Directory.Exists(FolderName) Then
            System.IO.Directory.CreateDirectory(FolderName)
        End If
        ' Graphics are copied to a Links subfolder of the target folder, and illust_ReLink later
        ' builds its relink paths from this same folder.
        Dim illFolderPath As String = FolderName & "\Links"

        'illファイルを指定folderにコピー&再リンク
        Dim ErrMsg As String = Copy_illFile_ReLink(FolderPath, illFolderPath, WcnCom, RcnCom)

        ' A non-Nothing result holds one line for each name clash in Links, and it stops the run
        ' before the book is copied.
        If Not ErrMsg Is Nothing Then
            MessageBox.Show(ErrMsg)
            hlDB.Close()
            Exit Sub
        End If

        '----------------------
        '指定folderのINDDファイル生成
        Dim NewBook As InDesign.Book = Copy_INDDFile(appID, Bookobj, BookName, FolderName)
        ' Copy_INDDFile returns the original book when the target .indb already exists, so
        ' matching file paths mean no new book was made.
        If NewBook.FilePath = Bookobj.FilePath Then
            MessageBox.Show("ブックの作成ができません" & vbCrLf & "同名のフォルダが存在しています")
            hlDB.Close()
            Exit Sub
        End If
        ' The original book is saved and closed before relinking, so the relinks change only the
        ' copied documents that the new book opens.
        Bookobj.Close(idSaveOptions.idYes)

        '----------------------
        'Illustratorファイルのリンクし直し文書保存（処理対象：新規ブック）
        illust_ReLink(appID, NewBook, WcnCom, RcnCom, FolderPath, illFolderPath)

        NewBook.Save()


        hlDB.Close()

        If File.Exists(ndbPath) Then
            File.Delete(ndbPath)
        End If

        MessageBox.Show("ブックのコピー、イラストを再リンクしました", "処理終了")
    End Sub

    ''' <summary>
    ''' Returns True only if the catalog and all tables were created. Any exception is caught and
    ''' gives False, and ReSet_Illust treats False as a failed temporary file.
    ''' </summary>
    Function Create_mdb(ByVal mdbPath As String) As Boolean
        Create_mdb = False

        Const cnstSqlStr_Connect As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source="

        Dim Cat As ADOX.Catalog
        Try
            If File.Exists(mdbPath) Then
                File.Delete(mdbPath)
            End If

            Cat = New ADOX.Catalog
            ' Creating the catalog with the Jet 4.0 provider string writes a new empty .mdb file
            ' at mdbPath.
            Call Cat.Create(cnstSqlStr_Connect & mdbPath)


            'テーブル生成---------------------------------------------------------
            'ブック参照（登録）テーブル
            Dim Tbl As New ADOX.Table
            With Tbl
                .Name = "tbl_ref"
                With .Columns
                    .Append("bookcode", ADOX.DataTypeEnum.adVarWChar, 25)
                    .Append("sdoc", ADOX.DataTypeEnum.adVarWChar, 30)
                    .Append("sname", ADOX.DataTypeEnum.adVarWChar, 255)
                    .Append("ddoc", ADOX.DataTypeEnum.adVarWChar, 30)
                    .Append("dname", ADOX.DataTypeEnum.adVarWChar, 255)
                    .Append("flag", ADOX.DataTypeEnum.adBoolean)
                End With
            End With
            Cat.Tables.Append(Tbl)

            'クロス・相互参照（登録）テーブル
            Tbl = New ADOX.Table
            With Tbl
                .Name = "tbl_crossref"
                With .Columns
                    .Append("sdoc", ADOX.DataTypeEnum.adVarWChar, 30)
                    .Append("sname", ADOX.DataTypeEnum.adVarWChar, 255)
                    .Append("ddoc", ADOX.DataTypeEnum.adVarWChar, 30)
                    .Append("dname", ADOX.DataTypeEnum.adVarWChar, 255)
                    .Append("flag", ADOX.DataTypeEnum.adBoolean)
                    .Append("refflag", ADOX.DataTypeEnum.adBoolean)
                End With
            End With
            Cat.Tables.Append(Tbl)

            'ソース・ドキュメントテーブル
            Tbl = New ADOX.Table
            With Tbl
                .Name = "tbl_source"
                With .Columns
                    .Append("sdoc", ADOX.DataTypeEnum.adVarWChar, 30)
                    .Append("sname", ADOX.DataTypeEnum.adVarWChar, 255)
                    .Append("flag", ADOX.DataTypeEnum.adBoolean)
                End With
            End With
            Cat.Tables.Append(Tbl)

            'デスティネーション・ドキュメントテーブル
            Tbl = New ADOX.Table
            With Tbl
                .Name = "tbl_destination"
                With .Columns
                    .Append("ddoc", ADOX.DataTypeEnum.adVarWChar, 30)
                    .Append("dname", ADOX.DataTypeEnum.adVarWChar, 255)
                    .Append("cnt", ADOX.DataTypeEnum.adInteger)
                    .Append("refflag", ADOX.DataTypeEnum.adBoolean)
                End With
            End With
            Cat.Tables.Append(Tbl)

            Tbl = New ADOX.Table
            With Tbl
                .Name = "tbl_destination_buf"
                With .Columns
                    .Append("ddoc", ADOX.DataTypeEnum.adVarWChar, 30)
                    .Append("dname", ADOX.DataTypeEnum.adVarWChar, 255)
                    .Append("cnt", ADOX.DataTypeEnum.adInteger)
                End With
            End With
            Cat.Tables.Append(Tbl)

            '文書内配置illustratorファイルの情報テーブル
            Tbl = New ADOX.Table
            With Tbl
                .Name = "illust"
                With .Columns
                    .Append("doc", ADOX.DataTypeEnum.adVarWChar, 255)
                    .Append("name", ADOX.DataTypeEnum.adVarWChar, 255)
                    .Append("hash", ADOX.DataTypeEnum.adVarWChar, 255)
                    .Append("path", ADOX.DataTypeEnum.adLongVarWChar)
                    .Append("rename", ADOX.DataTypeEnum.adVarWChar, 255)
                    .Append("flag", ADOX.DataTypeEnum.adBoolean)
                End With
            End With
            Cat.Tables.Append(Tbl)

            Create_mdb = True

        Catch ex As Exception
            'DBFファイル生成エラー
            'エラー停止しない
        End Try
        Cat = Nothing

        Return Create_mdb

    End Function

    ''' <summary>
    ''' Each document is opened without a window, scanned, and closed without saving, so the
    ''' original documents are only read here.
    ''' </summary>
    Sub GetInfo_in_Book(ByVal AppID As InDesign.Application, ByVal BookObj As InDesign.Book, ByVal cmd As OleDbCommand)
        For Each BookContent In BookObj.BookContents
            Dim DocumentObj As InDesign.Document = AppID.Open(BookContent.fullname, False)

            '文書内の配置済みillustratorファイル(名とHash)を取得しデータベースに登録
            Get_IllustHashCode(DocumentObj, cmd)

            'オープンした文書を閉じる
            DocumentObj.Close(InDesign.idSaveOptions.idNo)
        Next
    End Sub

    'イラスト名から'*'を除去
    Sub Remove_copyillustname(ByVal cmd As OleDbCommand, ByVal cmd2 As OleDbCommand)
        ' The starting values make the first row take the else branch and become the first kept
        ' name, unless that row's name contains an asterisk and its hash is empty, since VB
        ' compares an empty string equal to Nothing.
        Dim illName As String = "*"
        Dim illHash As String = Nothing

        'renameフィールドをリセット
        OleSQLCmd(cmd, "UPDATE illust SET rename = '', flag = false")

        'イラストファイルをname,hash順で昇順検索
        cmd2.CommandText = "SELECT name, hash FROM illust ORDER BY hash ASC, name ASC"
        Dim myReader As OleDbDataReader = cmd2.ExecuteReader()

        ' Rows arrive sorted by hash, then name. A name that contains the last kept name and has its
        ' hash gets that name as rename and flag true, which marks it as a copy; any other name
        ' becomes the new kept name. Example: "logo" then "logo copy" of the same content gives both
        ' rows rename "logo", and only "logo copy" is flagged.
        While myReader.Read()
            If Trim(CStr(myReader("name"))).IndexOf(illName) <> -1 AndAlso Trim(CStr(myReader("hash"))) = illHash Then
                If illName <> Trim(CStr(myReader("name"))) Then
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@rename", illName)
                    cmd.Parameters.AddWithValue("@name", myReader("name"))
                    cmd.Parameters.AddWithValue("@hash", myReader("hash"))
                    OleSQLCmd(cmd, "UPDATE illust SET rename = ?, flag = true WHERE name = ? AND hash = ?")
                    cmd.Parameters.Clear()
                End If
            Else
                illName = Trim(CStr(myReader("name")))
                illHash = Trim(CStr(myReader("hash")))
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@rename", illName)
                cmd.Parameters.AddWithValue("@name", myReader("name"))
                cmd.Parameters.AddWithValue("@hash", myReader("hash"))
                OleSQLCmd(cmd, "UPDATE illust SET rename = ? WHERE name = ? AND hash = ?")
                cmd.Parameters.Clear()
            End If
        End While
        myReader.Close()
    End Sub

    'illファイルを指定folderにコピー
    Function Copy_illFile_ReLink(ByVal destfolderPath As String, ByVal illFolderPath As String, ByVal cmd As OleDbCommand, ByVal cmd2 As OleDbCommand) As String
        Copy_illFile_ReLink = Nothing

        If Not Directory.Exists(illFolderPath) Then
            System.IO.Directory.CreateDirectory(illFolderPath)
        End If
        ' DISTINCT collapses the repeated rows that occur when a graphic is placed more than once,
        ' or the same file is placed in several documents.
        cmd.CommandText = "SELECT DISTINCT name, hash, path FROM illust WHERE flag = false"
        Dim myReader As OleDbDataReader = cmd.ExecuteReader()
        While myReader.Read()
            ' A file already in Links with the same name and hash counts as copied. One with a
            ' different hash is not overwritten; it is reported instead. A missing source file is not
            ' copied, so its links stay as they are.
            If File.Exists(illFolderPath & "\" & Path.GetFileName(CStr(myReader("path")))) Then
                If Trim(CStr(myReader("hash"))) <> Trim(GetMD5(illFolderPath & "\" & Path.GetFileName(CStr(myReader("path"))))) Then
                    Copy_illFile_ReLink = Copy_illFile_ReLink & "･" & Trim(myReader("name").ToString) & "と内容の異なる同名のデータが存在します。" & Doc_of_illfile(CStr(myReader("path")), cmd2) & vbCrLf
                End If
            ElseIf File.Exists(CStr(myReader("path"))) Then
                ' The copy keeps the source's file name, which is the name shown in the illust
                ' table's name column plus its extension.
                File.Copy(myReader("path").ToString, illFolderPath & "\" & Path.GetFileName(CStr(myReader("path"))))
            End If
        End While
        myReader.Close()
    End Function

    'INDDファイルを指定folderにコピー
    Function Copy_INDDFile(ByVal AppID As InDesign.Application, ByVal BookObj As InDesign.Book, ByVal BookName As String, ByVal FolderName As String) As InDesign.Book
        If Directory.Exists(FolderName) Then
            If File.Exists(FolderName & "\" & BookName & ".indb") Then
                Return BookObj
            End If
        Else
            Directory.CreateDirectory(FolderName)
        End If


        'ブックのコピー------------------------------------------
        Dim newbookObj As InDesign.Book = AppID.Books.Add(FolderName & "\" & BookName & ".indb")

        '自動再構成・再ページ付を停止する
        newbookObj.AutomaticDocumentConversion = False
        newbookObj.AutomaticPagination = False

        For Each BookContent In BookObj.BookContents
            'INDDファイル
            File.Copy(BookContent.fullname, FolderName & "\" & Path.GetFileName(BookContent.fullname))
            newbookObj.BookContents.Add(FolderName & "\" & Path.GetFileName(BookContent.fullname))
        Next

        '自動再構成・再ページ付を解除する
        newbookObj.AutomaticDocumentConversion = True
        newbookObj.AutomaticPagination = True

        Return newbookObj
    End Function

    'Illustratorファイルのリンクし直し
    Sub illust_ReLink(ByVal AppID As InDesign.Application, ByVal BookObj As InDesign.Book, ByVal cmd As OleDbCommand, ByVal cmd2 As OleDbCommand, ByVal FolderPath As String, ByVal illFolderPath As String)
        For Each BookContent As InDesign.BookContent In BookObj.BookContents
            Dim DocumentObj As InDesign.Document = AppID.Open(BookContent.FullName, False)

            '文書内の配置済みillustratorファイルに対し再リンクの実施
            For i As Integer = 1 To DocumentObj.AllGraphics.Count
                If TypeName(DocumentObj.AllGraphics.Item(i)) = "EPS" Then

                    Dim illustPath As String = DocumentObj.AllGraphics.Item(i).itemLink.filePath
                    Dim name As String = Path.GetFileNameWithoutExtension(illustPath)

                    '文書内illustratorファイルの情報（名とHash）を取得し再リンクの実施
                    'name,doc条件にてillustratorファイルパスを取得
                    cmd2.Parameters.Clear()
                    cmd2.Parameters.AddWithValue("@doc", Path.GetFileNameWithoutExtension(DocumentObj.Name))
                    cmd2.Parameters.AddWithValue("@name", name)
                    cmd2.CommandText = "SELECT name, path, rename FROM illust WHERE doc = ? AND name = ?"

                    Dim myReader As OleDbDataReader = cmd2.ExecuteReader()

                    While myReader.Read()

                        illustPath = illFolderPath & "\" & Trim(CStr(myReader("rename"))) & Path.GetExtension(CStr(myReader("path")))

                        If File.Exists(illustPath) Then

                            DocumentObj.AllGraphics.Item(i).itemLink.relink(illustPath)

                            ' Each successful relink adds a line of document, old link name and
                            ' new file name to the csvtext box on Form1.
                            Form1.csvtext.Text = Form1.csvtext.Text & vbCrLf & Path.GetFileNameWithoutExtension(DocumentObj.Name) & "," & Trim(name) & "," & Path.GetFileNameWithoutExtension(illustPath)

                            Exit While
                        End If
                    End While

                    myReader.Close()
                    cmd2.Parameters.Clear()

                    '文書内のPSイラストのリンクを更新
                    DocumentObj.AllGraphics.Item(i).itemLink.Update()


                End If
            Next

            ' Each copied document is saved on close, which keeps its relinks.
            DocumentObj.Close(InDesign.idSaveOptions.idYes)
        Next

    End Sub

    ''' <summary>
    ''' Inserts one row per EPS graphic. The hash is an empty string when the linked file is
    ''' missing, since GetMD5 then returns Nothing, and the path is stored in full form so later
    ''' comparisons use the same text.
    ''' </summary>
    Sub Get_IllustHashCode(ByVal DocumentObj As InDesign.Document, ByVal cmd As OleDbCommand)
        For i As Integer = 1 To DocumentObj.AllGraphics.Count
            If TypeName(DocumentObj.AllGraphics.Item(i)) = "EPS" Then
                Dim illustPath As String = DocumentObj.AllGraphics.Item(i).itemLink.filePath
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@doc", Path.GetFileNameWithoutExtension(DocumentObj.Name))
                cmd.Parameters.AddWithValue("@name", Path.GetFileNameWithoutExtension(illustPath))
                cmd.Parameters.AddWithValue("@hash", If(GetMD5(illustPath), ""))
                cmd.Parameters.AddWithValue("@path", Path.GetFullPath(illustPath))
                OleSQLCmd(cmd, "INSERT INTO illust (doc, name, hash, path, rename, flag) VALUES (?, ?, ?, ?, '', false)")
                cmd.Parameters.Clear()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Errors are caught and turned into a False result. CommandText is cleared on both paths, so
    ''' each caller must set its own statement and parameters before the next use.
    ''' </summary>
    Function OleSQLCmd(ByVal cmd As OleDbCommand, ByVal sqlStr As String) As Boolean

        Try
            cmd.CommandText = sqlStr
            cmd.ExecuteNonQuery()
            cmd.CommandText = Nothing
            OleSQLCmd = True
        Catch ex As Exception
            cmd.CommandText = Nothing
            OleSQLCmd = False
        End Try

    End Function

    ''' <summary>
    ''' Returns Nothing for a missing file, otherwise each digest byte written with Hex and joined
    ''' in order. Stored and compared hashes both come from this function, so their text forms
    ''' match.
    ''' </summary>
    Function GetMD5(ByVal FilePath As String) As String
        Dim objMD5 As New System.Security.Cryptography.MD5CryptoServiceProvider()
        Dim strHash As String = Nothing

        If File.Exists(FilePath) Then
            '引数に指定されたファイルのハッシュ値を求める
            Dim fileStrm As New System.IO.FileStream(FilePath, System.IO.FileMode.Open, System.IO.FileAccess.Read)
            Dim hash() As Byte = objMD5.ComputeHash(fileStrm)
            fileStrm.Close()

            'Bit型をString型に変換
            For Each bt As Byte In hash
                strHash += Hex(bt)
            Next
        Else
            Return Nothing
        End If
        Return strHash
    End Function

    ''' <summary>
    ''' Lists the documents whose rows with flag false have this exact path, each followed by a
    ''' comma. Only a doc that repeats the row just before it is skipped, so rows A, A, B give " *
    ''' 対象ドキュメント:A,B,". With no rows, the result is Nothing.
    ''' </summary>
    Function Doc_of_illfile(ByVal illPath As String, ByVal cmd2 As OleDbCommand) As String
        Doc_of_illfile = Nothing

        Dim preDoc As String = ""
        '指定path検索
        cmd2.Parameters.Clear()
        cmd2.Parameters.AddWithValue("@path", illPath)
        cmd2.CommandText = "SELECT doc FROM illust WHERE path = ? AND flag = false"
        Dim myReader As OleDbDataReader = cmd2.ExecuteReader()
        While myReader.Read()
            If preDoc <> Trim(myReader("doc").ToString) Then
                Doc_of_illfile = Doc_of_illfile & Trim(myReader("doc").ToString) & ","
            End If
            preDoc = Trim(myReader("doc").ToString)
        End While
        myReader.Close()
        cmd2.Parameters.Clear()
        If Doc_of_illfile <> "" Then
            Doc_of_illfile = " * 対象ドキュメント:" & Doc_of_illfile
        End If
    End Function

    ''' <summary>
    ''' Appends one line to IDExport.csv on the desktop. OpenWrite creates the file if it is
    ''' missing, and the seek to the end keeps existing text from being overwritten.
    ''' </summary>
    Sub Savetxtfile(ByVal strtxt As String)
        ' デスクトップのパス
        Dim sDesktopPath As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory)
        ' 書き込み用ストリームの作成
        Dim fs As System.IO.FileStream = System.IO.File.OpenWrite(sDesktopPath + "\IDExport.csv")
        Dim sw As New System.IO.StreamWriter(fs)

        ' ファイルの一番後ろに移る
        sw.BaseStream.Seek(0, System.IO.SeekOrigin.End)

        sw.WriteLine(strtxt)

        ' クローズ
        sw.Flush()
        sw.Close()
        fs.Close()
    End Sub
End Module
