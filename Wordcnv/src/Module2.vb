' Converts the page description files PRN_PICT and PRN_CHAR into an xlsx workbook. Excel_mode
' drives the run: it picks a template and row and column metrics from the font size, has make_meta
' draw each block's graphics into per-block EMF files, and has Make_XlsFile_Wide lay text,
' matrices and those images onto sheets through XlsxCreator. It then unzips the saved workbook,
' has Excel_cnv rewrite sharedStrings.xml so the $U/$S...$Z markers added by
' Set_UpDown_String_addEle become sized text runs, patches the drawing anchors and zips the
' package back. The module-level fields carry metrics and parse state between these steps, so
' Excel_mode has to set them before the other functions run.
Imports JalvoRia.ExcelCreator
Imports JalvoRia.ExcelCreator.Xlsx

Module Module2
    ''' <summary>
    ''' Progress window shared by make_meta, Make_XlsFile_Wide and Excel_mode; its Cansel_SW flag is
    ''' polled after DoEvents in the read loops, and Excel_mode checks it so a cancelled run exits
    ''' without an error message.
    ''' </summary>
    Dim frm1 As New Form1
    Dim meta As Imaging.Metafile
    Dim emfg As Graphics
    ''' <summary>
    ''' Parse state for the current BLOCK, text, MATRIX and matrix cell records; Make_XlsFile_Wide
    ''' overwrites these record by record and reads Blk again when a finished block is flushed to
    ''' the sheet.
    ''' </summary>
    Public Blk As BlockInfo
    Public Lbl As LabelInfo
    Public Mat As MatrixInfo
    Public Cel As CellInfo
    ''' <summary>
    ''' Border values filled by Make_XlsFile_Wide according to LineWidthSW: element 1 is passed for
    ''' cell frame codes above 4, element 0 for codes 1 to 4.
    ''' </summary>
    Public LineWidthDT(2) As Long
    Dim NewBrush As Integer
    Dim OldBrush As Integer
    ''' <summary>
    ''' Paper size, set to 210 by 297 by Excel_mode; mmPaperW feeds the printable width, the EMF
    ''' bounds in make_meta and the image width in Make_XlsFile_Wide.
    ''' </summary>
    Public mmPaperH As Double
    Public mmPaperW As Double
    ''' <summary>
    ''' Margins are divided by 10 when passed to the sheet and when subtracted from mmPaperW, but
    ''' are subtracted unscaled from record x coordinates, which share FontSz's scale.
    ''' </summary>
    Public MarginLeft As Double
    Public MarginTop As Double
    Public MarginBottom As Double
    Public MarginRight As Double
    Public AllPage As Integer
    ''' <summary>
    ''' MatRowHeightRate is a ratio times ten: 10 keeps matrix rows at OrgRowHeight, and any other
    ''' value sets MatRowHeightSw and scales OrgRowHeight by rate / 10.
    ''' </summary>
    Public MatRowHeightRate As Integer
    Public MatRowHeightSw As Boolean
    ''' <summary>
    ''' intFontSz is the body size times ten (120 means 12 point); FontSz is that value times 25.4 /
    ''' 72, the unit record coordinates are divided by to find rows and half-width columns.
    ''' </summary>
    Public FontSz As Double
    Public intFontSz As Integer
    ''' <summary>
    ''' XlsOpenO is the template path chosen by Excel_mode; XlsOpenS is passed as the first argument
    ''' of OpenBook next to it.
    ''' </summary>
    Public XlsOpenO As String
    Public XlsOpenS As String
    ''' <summary>
    ''' Per-font constants set by Excel_mode: OrgRowHeight is the normal row height, OrgColWidth a
    ''' column width, EmfScaleH and EmfScaleW stretch every placed image, and EmfIndentX shifts
    ''' block images to the right.
    ''' </summary>
    Public OrgRowHeight As Double
    Public OrgColWidth As Double
    Public EmfScaleH As Double
    Public EmfScaleW As Double
    Public EmfIndentX As Double
    Public MatRowHeight As Double
    ''' <summary>
    ''' TFontSz and intTFontSz are the title size in the same two forms as FontSz and intFontSz;
    ''' TreeRowHeight is the row height given to title rows.
    ''' </summary>
    Public TFontSz As Double
    Public intTFontSz As Integer
    Public TreeRowHeight As Double
    ''' <summary>
    ''' ColWidthSw 0 selects the narrower template and counts two sheet columns per FontSz of matrix
    ''' width; any other value selects the W template and counts one.
    ''' </summary>
    Public ColWidthSw As Integer
    Public LineWidthSW As Integer
    ''' <summary>
    ''' Create_SW is set False when Make_XlsFile_Wide starts and True only after the workbook has
    ''' been saved.
    ''' </summary>
    Public Create_SW As Boolean
    ''' <summary>
    ''' Fields of one BLOCK record in file order; TSw 1 means the block's first text row is a title
    ''' row, which shifts label rows and the block's height in rows.
    ''' </summary>
    Public Structure BlockInfo
        Public No As Long     '  シート№ 改ページ管理用
        Dim Left As Double      ' ブロック枠 左座標
        Dim Top As Double       ' ブロック枠 上座標
        Dim Right As Double     ' ブロック枠 右座標
        Dim Bottom As Double    ' ブロック枠 下座標
        Dim sw As Integer       ' ブロック枠表示スイッチ(1:あり，0:なし)
        Dim TSw As Integer      ' タイトル行表示スイッチ(1:あり，0:なし)
    End Structure

    ''' <summary>
    ''' Text record fields; Str is the remainder of the record line with its first and last
    ''' characters, the quotes, removed.
    ''' </summary>
    Public Structure LabelInfo
        Dim PosX As Double   '　文字 座標
        Dim PosY As Double   '　文字 座標
        Dim Sz As Double     '　文字 文字サイズ
        Dim dmy As Double    '　文字幅 余白
        Dim Str As String    '　文字 文書
    End Structure

    ''' <summary>
    ''' nColJoin holds, for each matrix column, how many sheet columns it spans; StCol is the first
    ''' sheet column of the matrix.
    ''' </summary>
    Public Structure MatrixInfo
        Dim nRow As Integer      '  行数
        Dim nCol As Integer      '  列数
        Dim IndentY As Integer   '  行間スペース数
        Dim PosX As Double       '  開始座標X mm（マトリックス開始 X-mm）
        Dim RowHeight As Double  '  行高さ(単位 mm)
        Dim StRow As Integer     '  行方向開始位置（行№)
        Dim StCol As Integer     '  列方向開始位置（列№）
        Dim ColWidth() As Double '  カラム方向幅
        Dim nColJoin() As Integer  ' カラム方向幅（文字数）
    End Structure

    ''' <summary>
    ''' LineSwStr is read as six digits: 1 and 2 are the diagonals, 3 to 6 are left, bottom, right
    ''' and top. Align 1, 4 and 7 mean left, centre and right.
    ''' </summary>
    Public Structure CellInfo
        Dim LineSwStr As String      ' カラム基本フレーム（4ビット）0字枠設定なし, 1実線, 2点線
        Dim Align As Integer         ' セル内文字の左右位置
        Dim width As Double          ' カラム幅
        Dim Str As String            ' 文字列
    End Structure

    ''' <summary>
    ''' JointSt and JointEd are set only on the first cell of a run followed by "@" cells, to that
    ''' cell's index and the run's last index; every other cell keeps -1.
    ''' </summary>
    Public Structure RowDataInfo        ' 行単位の列情報を管理する
        Dim ColDt() As CellInfo
        Dim JointSt() As Integer        ' 連結マージスタートカラム（必用ないかも？）
        Dim JointEd() As Integer        ' 連結マージエンドカラム（必用ないかも？）
    End Structure
    Public RowDt As RowDataInfo

    ''' <summary>
    ''' Superscript and subscript spans of one text row: St is the byte column, Ln the length, sw 1
    ''' for up and 2 for down, and StM the position from cntMidMbcs, shifted as earlier spans are
    ''' widened.
    ''' </summary>
    Public Structure UeSita             ' 上付き・下付き文字の情報
        Dim Cnt As Integer
        Dim St() As Integer
        Dim Ln() As Integer
        Dim sw() As Integer
        Dim StM() As Integer
    End Structure

    ''' <summary>
    ''' OrgCols is the printable width in sheet columns (page breaks go at OrgCols - 1); nPageSheet
    ''' is how many pages share one sheet, each reserving 65 rows. intMFontSz is the matrix cell
    ''' size, intUFontSz the superscript run size, and intSFontSz the subscript run size, written
    ''' with one decimal.
    ''' </summary>
    Public OrgCols As Integer
    Public nPageSheet As Integer
    Public intMFontSz As Integer
    Public intUFontSz As Integer
    Public intSFontSz As Double

    ''' <summary>
    ''' Converts pages PAGE_START to PAGE_END into OUT_FILE.xlsx. Every failure ends in a message
    ''' box; wkStr is reassigned before each stage so the ERR_SUB handler reports the stage that
    ''' raised.
    ''' </summary>
    Public Sub Excel_mode(ByVal OUT_FILE As String, ByVal PAGE_ALL As Integer,
                           ByVal PAGE_START As Integer, ByVal PAGE_END As Integer)

        On Error GoTo ERR_SUB

        Dim wkStr As String
        Dim f_in As System.IO.StreamReader
        Dim f_out As System.IO.StreamWriter
        Dim Status As Integer

        mmPaperW = 210
        mmPaperH = 297

        ' ディレクトリー移動
        ChDrive(Path_Exe)
        ' Relative paths such as META_FILE, PRN_PICT and Excel_Xlsx resolve against Path_Exe, so
        ' the drive and directory are switched before any file is touched.
        ChDir(Path_Exe)

        ' Deletes a leftover zip, waits a second, then checks and deletes again in case the first
        ' delete had not yet taken effect.
        If My.Computer.FileSystem.FileExists("excel_xlsx.zip") Then My.Computer.FileSystem.DeleteFile("excel_xlsx.zip")
        System.Threading.Thread.Sleep(1000)
        If IO.File.Exists("excel_xlsx.zip") Then IO.File.Delete("excel_xlsx.zip")

        ' intFontSz chooses the template and its metrics together; the W template is used whenever
        ' ColWidthSw is not 0. Only 120, 110, 100 and 90 are accepted.
        Select Case intFontSz
            Case 120
                If ColWidthSw = 0 Then
                    XlsOpenO = Path_Exe & "/Point_Xlsx/TMP-12P.XLSX"
                Else
                    XlsOpenO = Path_Exe & "/Point_Xlsx/TMP-12PW.XLSX"
                End If
                ' The four assignments that follow this case's first settings replace them, so the
                ' 12-point values in effect are OrgRowHeight 12.75, OrgColWidth 0.62, EmfScaleH
                ' 1.0625 and EmfScaleW 1.
                OrgRowHeight = 12
                EmfScaleH = 1
                EmfScaleW = 1

                OrgRowHeight = 12.75     '1.4.6
                OrgColWidth = 0.62      ' 1.4.6
                EmfScaleH = 1.0625      ' 1.4.6
                EmfScaleW = 1           ' 1.4.6
                EmfIndentX = 0.7        ' 1.4.6
                intMFontSz = 11
                intUFontSz = 9
                intSFontSz = 6

            Case 110
                If ColWidthSw = 0 Then
                    XlsOpenO = Path_Exe & "/Point_Xlsx/TMP-11P.XLSX"
                Else
                    XlsOpenO = Path_Exe & "/Point_Xlsx/TMP-11PW.XLSX"
                End If
                OrgRowHeight = 12
                OrgColWidth = 0.62
                EmfScaleH = 1.090909       ' 1.2.0
                EmfScaleW = 1.090909
                EmfIndentX = 0.5
                intMFontSz = 10
                intUFontSz = 8
                intSFontSz = 5.5

            Case 100
                If ColWidthSw = 0 Then
                    XlsOpenO = Path_Exe & "/Point_Xlsx/TMP-10P.XLSX"
                Else
                    XlsOpenO = Path_Exe & "/Point_Xlsx/TMP-10PW.XLSX"
                End If
                OrgRowHeight = 10.5
                OrgColWidth = 0.58
                EmfScaleH = 1.05            ' 1.2.0
                EmfScaleW = 1.05
                EmfIndentX = 1
                intMFontSz = 9
                intUFontSz = 8
                intSFontSz = 5

            Case 90
                If ColWidthSw = 0 Then
                    XlsOpenO = Path_Exe & "/Point_Xlsx/TMP-09P.xlsX"
                Else
                    XlsOpenO = Path_Exe & "/Point_Xlsx/TMP-09PW.xlsX"
                End If
                OrgRowHeight = 9.75
                OrgColWidth = 0.55
                EmfScaleH = 1.083333       ' 1.2.0
                EmfScaleW = 1
                EmfIndentX = 0
                intMFontSz = 8
                intUFontSz = 6
                intSFontSz = 4.5

            ' Example: intFontSz 130 is reported as 13 point and the method returns before any
            ' metafile or workbook is made.
            Case Else
                Dim Msg As String
                Msg = "文字サイズ " & CStr(intFontSz / 10) & " pointには対応していません。" & vbCrLf &
                      "以下のポイントを選択し再度実行してください。" & vbCrLf &
                      " 12point , 11point , 10point , 9point"
                MsgBox(Msg, vbMsgBoxSetForeground, "ViewAEC → Excel")
                Exit Sub
        End Select

        wkStr = "ページ設定中にエラーが発生しました"

        Dim mWidth, mHeight As Double
        Dim iWidth As Double

        ' 印刷領域幅
        mWidth = mmPaperW - (MarginLeft + MarginRight) / 10
        mWidth = mmPaperW - MarginLeft / 10             ' 1.1.0
        ' Printable width goes from mm to inches to points: with MarginLeft 200, mWidth is 210 -
        ' 20 = 190, 190 / 25.4 = 7.48 and iWidth is about 538.6.
        mHeight = mWidth / 25.4
        iWidth = mHeight * 72       ' 1pt=0.3528mm 72pt=25.4mm

        ' OrgCols counts two half-width columns per body character, less one: for 12 point and
        ' iWidth 538.6, Int(538.6 / 12) = 44 gives 87. Unsupported sizes never reach here because
        ' they returned above.
        If intFontSz = 120 Then
            OrgCols = (Int(iWidth / 12) * 2) - 1
        ElseIf intFontSz = 110 Then
            OrgCols = (Int(iWidth / 11) * 2) - 1
        ElseIf intFontSz = 100 Then
            OrgCols = (Int(iWidth / 10) * 2) - 1
        ElseIf intFontSz = 90 Then
            OrgCols = (Int(iWidth / 9) * 2) - 1
        End If

        ' Title rows use OrgRowHeight when both sizes match; otherwise the title point size is
        ' raised to the next multiple of 0.75 above it. Example: intTFontSz 140 gives Int(18.67) +
        ' 1 = 19, times 0.75 = 14.25; an exact multiple such as 150 still moves up a step, to
        ' 15.75.
        If intFontSz = intTFontSz Then
            TreeRowHeight = OrgRowHeight
        Else
            TreeRowHeight = (Int(intTFontSz / 10 / 0.75) + 1) * 0.75
        End If

        ' マトリクス行高さ計算
        If MatRowHeightRate = 10 Then
            MatRowHeightSw = False
        Else
            MatRowHeightSw = True
            ' Example: MatRowHeightRate 15 with OrgRowHeight 12.75 gives 1.5 × 12.75 = 19.125.
            MatRowHeight = ((MatRowHeightRate / 10) * OrgRowHeight)
        End If

        wkStr = "画像ファイル変換中にエラーが発生しました"

        ' ＰＰＳファイルの内容を画像ファイルに変換する Start -->

        If make_meta(PAGE_ALL, PAGE_START, PAGE_END) = False Then
            ' A False result after a cancel exits quietly, because make_meta has already closed
            ' and disposed the form on that path.
            If frm1.Cansel_SW Then
                Exit Sub
            End If
            MsgBox(wkStr, vbCritical + vbMsgBoxSetForeground, "異常終了")
            frm1.Close()
            frm1.Dispose()
            Exit Sub
        End If
        wkStr = "文書ファイル変換中にエラーが発生しました"
        ' Any non-zero status means failure or cancel; on cancel Make_XlsFile_Wide has already
        ' closed the form and returned -1.
        Status = Make_XlsFile_Wide(PAGE_ALL, PAGE_START, PAGE_END)
        If Status <> 0 Then
            If frm1.Cansel_SW Then
                Exit Sub
            End If
            MsgBox(wkStr, vbCritical + vbMsgBoxSetForeground, "異常終了")
            frm1.Close()
            frm1.Dispose()
            Exit Sub
        End If

        frm1.Label2.Text = "文書ファイル編集中…"
        frm1.Refresh()

        ' From here on, paths are relative to Excel_Xlsx, where the workbook saved as
        ' excel_xlsx.xlsx is expected.
        ChDir("Excel_Xlsx")

        wkStr = "一時保存ファイル [excel_xlsx.zip] が削除できませんでした"
        If My.Computer.FileSystem.FileExists("excel_xlsx.zip") Then My.Computer.FileSystem.DeleteFile("excel_xlsx.zip")
        System.Threading.Thread.Sleep(1000)
        If IO.File.Exists("excel_xlsx.zip") Then IO.File.Delete("excel_xlsx.zip")

        wkStr = "一時保存ファイルの操作中にエラーが発生しました"
        My.Computer.FileSystem.RenameFile("excel_xlsx.xlsx", "excel_xlsx.zip")       ' 一旦拡張子をzipに変更する
        ' The workbook is renamed to .zip so it can be extracted. ZipFile.ExtractToDirectory
        ' without overwrite throws when a target file exists, so [Content_Types].xml and the xl,
        ' docProps and _rels folders left by an earlier run are removed first.
        If My.Computer.FileSystem.FileExists("[Content_Types].xml") Then My.Computer.FileSystem.DeleteFile("[Content_Types].xml")
        System.Threading.Thread.Sleep(1000)
        If IO.File.Exists("[Content_Types].xml") Then IO.File.Delete("[Content_Types].xml")

        ' ファイルを展開する
        If My.Computer.FileSystem.DirectoryExists("xl") Then My.Computer.FileSystem.DeleteDirectory("xl", FileIO.DeleteDirectoryOption.DeleteAllContents)
        If My.Computer.FileSystem.DirectoryExists("docProps") Then My.Computer.FileSystem.DeleteDirectory("docProps", FileIO.DeleteDirectoryOption.DeleteAllContents)
        If My.Computer.FileSystem.DirectoryExists("_rels") Then My.Computer.FileSystem.DeleteDirectory("_rels", FileIO.DeleteDirectoryOption.DeleteAllContents)

        If IO.File.Exists("Excel_UNZIP.VBS") Then IO.File.Delete("Excel_UNZIP.VBS")

        ' The target "../Excel_Xlsx" is the current folder itself, so the package parts are
        ' extracted beside the zip.
        System.IO.Compression.ZipFile.ExtractToDirectory("excel_xlsx.zip", "../Excel_Xlsx")

        ' Temp フォルダの取得
        Dim tempFolder As String =
        System.IO.Path.GetTempPath()

        ' Removes temp directories matching this name pattern; every file's attributes are reset
        ' to Normal first, because read-only files would make DeleteDirectory fail.
        For Each tempDir As String In
            My.Computer.FileSystem.GetDirectories(
                tempFolder,
                FileIO.SearchOption.SearchTopLevelOnly,
                "excel_xlsx.zip の一時ディレクトリ*")
            Dim di As System.IO.DirectoryInfo =
                New System.IO.DirectoryInfo(tempDir)
            '属性を標準にしてから削除する
            di.Attributes = System.IO.FileAttributes.Normal
            Dim f As System.IO.FileInfo
            For Each f In di.GetFiles("*", System.IO.SearchOption.AllDirectories)
                f.Attributes = System.IO.FileAttributes.Normal
            Next

            My.Computer.FileSystem.DeleteDirectory(
                           tempDir,
                           FileIO.DeleteDirectoryOption.DeleteAllContents)
        Next

        ' A workbook without shared strings has no text to rewrite, so Excel_cnv is skipped. The
        ' untouched copy org_sharedStrings.xml is Excel_cnv's input, and the original path is its
        ' output.
        If My.Computer.FileSystem.FileExists("xl/sharedStrings.xml") Then
            My.Computer.FileSystem.CopyFile("xl/sharedStrings.xml", "org_sharedStrings.xml", True)

            wkStr = "文書ファイル編集中にエラーが発生しました"
            If Excel_cnv() = False Then
                MsgBox(wkStr, vbCritical + vbMsgBoxSetForeground, "異常終了")
                frm1.Close()
                frm1.Dispose()
                Exit Sub
            End If
        End If

        ChDrive(Path_Exe)               ' 1.4.6 意味あるかは不明
        ChDir(Path_Exe)                 ' 1.4.6 意味あるかは不明

        If My.Computer.FileSystem.FileExists("Excel_Xlsx/excel_xlsx.zip") Then My.Computer.FileSystem.DeleteFile("Excel_Xlsx/excel_xlsx.zip")
        System.Threading.Thread.Sleep(1000)
        If IO.File.Exists("Excel_Xlsx/excel_xlsx.zip") Then IO.File.Delete("Excel_Xlsx/excel_xlsx.zip")

        Dim Drawings_File As String
        Dim strtmp As String
        Dim twocellAnchor As String

        ' Each drawing part is read whole, has editAs="oneCell" removed from its twoCellAnchor
        ' tags and is written back over the same file in UTF-8.
        If My.Computer.FileSystem.DirectoryExists("Excel_Xlsx/xl/drawings") Then
            For Each Drawings_File In My.Computer.FileSystem.GetFiles(
                    "Excel_Xlsx/xl/drawings",
                    FileIO.SearchOption.SearchTopLevelOnly,
                    "*.xml")

                f_in = My.Computer.FileSystem.OpenTextFileReader(
                    Drawings_File,
                    System.Text.Encoding.GetEncoding("UTF-8"))
                '読み込んで表示する
                strtmp = f_in.ReadToEnd()

                twocellAnchor = Replace(strtmp, "<xdr:twoCellAnchor editAs=""oneCell"">", "<xdr:twoCellAnchor>")
                '閉じる
                f_in.Dispose()

                '書き込むファイルが既に存在している場合は、上書きする
                f_out = My.Computer.FileSystem.OpenTextFileWriter(
                        Drawings_File,
                        False,
                        System.Text.Encoding.GetEncoding("UTF-8"))
                'ファイルに書き込む
                f_out.WriteLine(twocellAnchor)
                '閉じる
                f_out.Dispose()
            Next
        End If

        ' The zip inside Excel_Xlsx was deleted above so it is not packed again.
        ' CreateFromDirectory with includeBaseDirectory False puts the parts at the archive root,
        ' with entry names encoded as shift_jis, and writes excel_xlsx.zip into Path_Exe.
        System.Threading.Thread.Sleep(1000)

        ' ファイルを圧縮する
        System.IO.Compression.ZipFile.CreateFromDirectory("Excel_Xlsx", "excel_xlsx.zip", System.IO.Compression.CompressionLevel.Optimal, False, System.Text.Encoding.GetEncoding("shift_jis"))

        ' From this point any error is reported as the output file not being writable, since the
        ' remaining failure point is the copy over OUT_FILE.xlsx.
        wkStr = OUT_FILE & ".xlsx が作成できませんでした。" & vbCr & "該当ファイルが編集中の可能性があります。"

        frm1.Label2.Text = "文書ファイル複製中…"
        System.Windows.Forms.Application.DoEvents()

        System.Threading.Thread.Sleep(1000)

        ' ファイルをコピーする
        My.Computer.FileSystem.CopyFile("excel_xlsx.zip", OUT_FILE & ".xlsx", True)

        ' The copy above overwrites an existing OUT_FILE.xlsx; success is reported before the
        ' temporary parts are removed.
        MsgBox(OUT_FILE & ".xlsx を作成しました", vbInformation + vbMsgBoxSetForeground, "正常終了")
        frm1.Close()
        frm1.Dispose()

        frm1.Label2.Text = "不要ファイル消去中…"
        System.Windows.Forms.Application.DoEvents()

        ' Only the extracted parts and the sharedStrings copy are removed; the Excel_Xlsx folder
        ' itself stays for the next run.
        If My.Computer.FileSystem.DirectoryExists("Excel_Xlsx/xl") Then My.Computer.FileSystem.DeleteDirectory("Excel_Xlsx/xl", FileIO.DeleteDirectoryOption.DeleteAllContents)
        If My.Computer.FileSystem.DirectoryExists("Excel_Xlsx/docProps") Then My.Computer.FileSystem.DeleteDirectory("Excel_Xlsx/docProps", FileIO.DeleteDirectoryOption.DeleteAllContents)
        If My.Computer.FileSystem.DirectoryExists("Excel_Xlsx/_rels") Then My.Computer.FileSystem.DeleteDirectory("Excel_Xlsx/_rels", FileIO.DeleteDirectoryOption.DeleteAllContents)
        If My.Computer.FileSystem.FileExists("Excel_Xlsx/[Content_Types].xml") Then My.Computer.FileSystem.DeleteFile("Excel_Xlsx/[Content_Types].xml")
        If My.Computer.FileSystem.FileExists("Excel_Xlsx/org_sharedStrings.xml") Then My.Computer.FileSystem.DeleteFile("Excel_Xlsx/org_sharedStrings.xml")

        System.Threading.Thread.Sleep(1000)
        If IO.File.Exists("excel_xlsx.zip") Then IO.File.Delete("excel_xlsx.zip")     ' 1.4.6 追加

        Exit Sub

' Any runtime error in the method lands here and shows the most recently assigned wkStr.
ERR_SUB:
        MsgBox(wkStr, vbCritical + vbMsgBoxSetForeground, "異常終了")

    End Sub

    ''' <summary>
    ''' Returns the next tag: characters are read one at a time, anything before "&lt;" is dropped,
    ''' and reading stops at the first "&gt;". Text between tags is therefore lost, which is why
    ''' readxml2 exists for &lt;v&gt; values. Callers test EndOfStream first, because Read returns
    ''' -1 at the end and Convert.ToChar throws on it, which sends control to the caller's error
    ''' handler.
    ''' </summary>
    Function readxml(ByRef rd_str As IO.StreamReader) As String
        Dim rd_wk As String = ""
        Dim wk As String = ""
        Dim sw As Boolean = False
        Do
            rd_wk = Convert.ToChar(rd_str.Read())
            If rd_wk = "<" Then sw = True
            If sw = True Then wk = wk & rd_wk
            If rd_wk = ">" Then Exit Do
        Loop
        Return wk
    End Function
    ''' <summary>
    ''' Called right after readxml returned a &lt;v&gt; tag: reads the value text and its closing
    ''' tag up to "&gt;" and puts "&lt;v&gt;" in front, so the cell value survives the copy.
    ''' Example: a remaining stream of 12&lt;/v&gt; gives &lt;v&gt;12&lt;/v&gt;.
    ''' </summary>
    Function readxml2(ByRef rd_str As IO.StreamReader) As String
        Dim rd_wk As String = ""
        Dim wk As String = "<v>"
        Dim sw As Boolean = True
        Do
            rd_wk = Convert.ToChar(rd_str.Read())
            If sw = True Then wk = wk & rd_wk
            If rd_wk = ">" Then Exit Do
        Loop
        Return wk
    End Function
    ''' <summary>
    ''' Compacts the cell styles used by sheet2 to sheet100, stopping at the first missing number.
    ''' The first pass collects the distinct s= values; the second renumbers each cell tag to its
    ''' rank in the sorted list plus one; the last pass keeps only the matching xf entries in
    ''' styles.xml. Returns False on any error.
    ''' </summary>
    Public Function Excel_sheet() As Boolean
        Dim rdf As System.IO.StreamReader
        Dim wtf As System.IO.StreamWriter
        Dim wk_str As String = ""
        Dim chksw As Boolean = False
        Dim chkstr As Integer = 0
        On Error GoTo ERR_SUB

        ChDrive(Path_Exe)
        ChDir(Path_Exe)

        ' Holds up to 65 distinct style numbers. Unused slots hold 0, so Array.IndexOf finds s="0"
        ' at once and style 0 is never collected, which fits the last pass keeping xf 0
        ' unconditionally.
        Dim fontchk(64) As Integer     'フォントチェック用配列
        Dim nxt As Integer
        Dim conv As Integer
        Dim tmpcnt As Integer
        Dim tmpline As String

        'フォント情報を集める
        For nxt = 2 To 100
            If My.Computer.FileSystem.FileExists("Excel_Xlsx/xl/worksheets/sheet" & nxt.ToString & ".xml") = False Then Exit For

            rdf = My.Computer.FileSystem.OpenTextFileReader(
                    "Excel_Xlsx/xl/worksheets/sheet" & nxt.ToString & ".xml",
                    System.Text.Encoding.GetEncoding("UTF-8"))
            Do While rdf.EndOfStream = False
                wk_str = ""
                wk_str = readxml(rdf)
                ' The closing worksheet tag ends the scan of this sheet even if the stream
                ' continues.
                If InStr(wk_str, "</worksheet>", CompareMethod.Text) <> 0 Then Exit Do

                ' Cuts the tag down to the quoted value after its first "s=": for <c r="A1" s="5"
                ' t="s"> this leaves 5. Every <c tag is expected to carry an s attribute.
                If InStr(wk_str, "<c ", CompareMethod.Text) <> 0 Then
                    'それぞれの行にある s="xx" をさがす

                    wk_str = Mid(wk_str, InStr(wk_str, "s=", CompareMethod.Text))
                    wk_str = Mid(wk_str, InStr(wk_str, """", CompareMethod.Text) + 1)
                    wk_str = Left(wk_str, InStr(wk_str, """", CompareMethod.Text) - 1)

                    If Array.IndexOf(fontchk, Integer.Parse(wk_str)) = -1 Then
                        fontchk(tmpcnt) = Integer.Parse(wk_str)
                        tmpcnt += 1
                    End If

                End If

            Loop
            rdf.Close()
        Next

        '重複するデータを削除
        Dim chkmax As Integer
        ' chkmax is the last index of the distinct list; trimming to tmpcnt entries before sorting
        ' keeps the zero padding out of the sorted list.
        chkmax = tmpcnt - 1
        ReDim Preserve fontchk(tmpcnt - 1)

        Array.Sort(fontchk)

        '本番書き込み処理
        tmpline = ""
        For nxt = 2 To 100
            If My.Computer.FileSystem.FileExists("Excel_Xlsx/xl/worksheets/sheet" & nxt.ToString & ".xml") = False Then Exit For

            rdf = My.Computer.FileSystem.OpenTextFileReader(
                    "Excel_Xlsx/xl/worksheets/sheet" & nxt.ToString & ".xml",
                    System.Text.Encoding.GetEncoding("UTF-8"))
            wtf = My.Computer.FileSystem.OpenTextFileWriter(
                    "Excel_Xlsx/xl/worksheets/new_sheet" & nxt.ToString & ".xml",
                        False,
                        System.Text.Encoding.GetEncoding("UTF-8"))
            ' Writes each tag on its own line to new_sheet<n>.xml, which then replaces the sheet.
            Do While rdf.EndOfStream = False
                wk_str = ""
                wk_str = readxml(rdf)
                tmpline = wk_str
                If InStr(wk_str, "</worksheet>", CompareMethod.Text) <> 0 Then
                    wtf.WriteLine(tmpline)
                    Exit Do
                End If

                If InStr(wk_str, "<c ", CompareMethod.Text) <> 0 Then
                    'それぞれの行にある s="xx" をさがす

                    wk_str = Mid(wk_str, InStr(wk_str, "s=", CompareMethod.Text))
                    wk_str = Mid(wk_str, InStr(wk_str, """", CompareMethod.Text) + 1)
                    wk_str = Left(wk_str, InStr(wk_str, """", CompareMethod.Text) - 1)

                    ' The new number is the rank in the sorted list plus one: with styles {2, 5,
                    ' 9}, s="5" becomes s="2". A value not in the list, such as 0, gives -1 + 1 =
                    ' 0.
                    conv = Array.IndexOf(fontchk, Integer.Parse(wk_str)) + 1

                    'ここでスタイル番号の変換作業
                    tmpline = Replace(tmpline, "s=""" & wk_str & """", "s=""" & conv.ToString & """")
                    wtf.WriteLine(tmpline)
                Else
                    ' A <v> tag is followed by text that readxml would drop, so readxml2 reads the
                    ' value and its closing tag, and the whole element is written as one line.
                    If InStr(wk_str, "<v>", CompareMethod.Text) <> 0 Then
                        tmpline = readxml2(rdf)
                    End If


                    wtf.WriteLine(tmpline)
                End If
            Loop
            rdf.Close()
            wtf.Close()
            ' The rewritten sheet replaces the original, and the temporary file is deleted.
            My.Computer.FileSystem.CopyFile("Excel_Xlsx/xl/worksheets/new_sheet" & nxt.ToString & ".xml", "Excel_Xlsx/xl/worksheets/sheet" & nxt.ToString & ".xml", True)
            My.Computer.FileSystem.DeleteFile("Excel_Xlsx/xl/worksheets/new_sheet" & nxt.ToString & ".xml")
        Next

        'スタイルシートの用意
        rdf = My.Computer.FileSystem.OpenTextFileReader("Excel_Xlsx/xl/styles.xml", System.Text.Encoding.GetEncoding("UTF-8"))
        wtf = My.Computer.FileSystem.OpenTextFileWriter("Excel_Xlsx/xl/new_styles.xml",
                False,
                System.Text.Encoding.GetEncoding("UTF-8"))
        chksw = False
        Dim wk1 As String = ""
        Dim wk2 As String = ""
        Dim wk3 As String = ""
        tmpcnt = 0
        Dim filecount As Integer = 0
        Do While rdf.EndOfStream = False
            wk_str = ""
            If chksw = False Then
                wk_str = readxml(rdf)
                ' The cellXfs count is rewritten to chkmax + 2, the collected styles plus xf 0: 4
                ' for {2, 5, 9}.
                If InStr(wk_str, "cellXfs count=", CompareMethod.Text) <> 0 Then
                    chksw = True
                    tmpline = wk_str
                    tmpline = Mid(tmpline, InStr(tmpline, "cellXfs count=", CompareMethod.Text))
                    tmpline = Mid(tmpline, InStr(tmpline, """", CompareMethod.Text) + 1)
                    tmpline = Left(tmpline, InStr(tmpline, """", CompareMethod.Text) - 1)
                    wk_str = Replace(wk_str, "cellXfs count=""" & tmpline & """", "cellXfs count=""" & (chkmax + 2).ToString & """")
                    tmpcnt = 0
                End If
                wtf.WriteLine(wk_str)
            Else
                ' Inside cellXfs each xf entry is taken as exactly three tags. At </cellXfs>, the
                ' two tags after it and the rest of that line are copied, and the loop ends.
                wk1 = readxml(rdf)
                wk2 = readxml(rdf)
                wk3 = readxml(rdf)
                If InStr(wk1, "</cellXfs>", CompareMethod.Text) <> 0 Then
                    wtf.WriteLine(wk1)
                    wtf.WriteLine(wk2)
                    wtf.WriteLine(wk3)
                    wk1 = rdf.ReadLine
                    wtf.WriteLine(wk1)
                    Exit Do
                End If
                ' tmpcnt is the 1-based position of the current xf. Position 1 (xf 0) is always
                ' kept, and position n is kept when it equals the next sorted style plus one. So
                ' {2, 5, 9} keeps xf 0, 2, 5 and 9 in that order, matching the renumbered s values
                ' 1 to 3.
                tmpcnt += 1
                If filecount <= chkmax Then
                    If tmpcnt = 1 Then
                        wtf.WriteLine(wk1)
                        wtf.WriteLine(wk2)
                        wtf.WriteLine(wk3)
                    End If
                    If tmpcnt = fontchk(filecount) + 1 Then
                        wtf.WriteLine(wk1)
                        wtf.WriteLine(wk2)
                        wtf.WriteLine(wk3)
                        filecount += 1
                    End If
                End If
            End If
        Loop
        rdf.Close()
        wtf.Close()
        ' The compacted style sheet replaces styles.xml, and the temporary file is deleted.
        My.Computer.FileSystem.CopyFile("Excel_Xlsx/xl/new_styles.xml", "Excel_Xlsx/xl/styles.xml", True)
        My.Computer.FileSystem.DeleteFile("Excel_Xlsx/xl/new_styles.xml")

        Return (True)
' Any error closes the current reader and returns False.
ERR_SUB:
        rdf.Close()
        Return (False)
    End Function

    ''' <summary>
    ''' Scans the cellXfs entries of styles.xml, comparing each with the pending one on its first
    ''' two tags. The pending entry is written when a different one arrives, so consecutive
    ''' duplicates collapse; filecount counts those writes and is appended as a count= line. The
    ''' output stays in new_styles.xml, and styles.xml is left as it was.
    ''' </summary>
    Public Function Excel_styles() As Boolean
        On Error GoTo ERR_SUB

        ChDrive(Path_Exe)
        ChDir(Path_Exe)

        Dim rdf As System.IO.StreamReader
        Dim wtf As System.IO.StreamWriter

        'スタイルシートの用意
        rdf = My.Computer.FileSystem.OpenTextFileReader("Excel_Xlsx/xl/styles.xml", System.Text.Encoding.GetEncoding("UTF-8"))
        wtf = My.Computer.FileSystem.OpenTextFileWriter("Excel_Xlsx/xl/new_styles.xml",
                False,
                System.Text.Encoding.GetEncoding("UTF-8"))
        Dim wkline2, tmpc As String
        Dim chksw As Boolean = False
        Dim chk1 As String = "", chk2 As String = "", chk3 As String = ""
        Dim wk1, wk2, wk3 As String
        Dim filecount As Integer = 0

        ' Before cellXfs is reached, tags are copied one per line.
        Do While rdf.EndOfStream = False
            wkline2 = ""
            If chksw = False Then
                wkline2 = readxml(rdf)
                If InStr(wkline2, "cellXfs count=", CompareMethod.Text) <> 0 Then
                    chksw = True
                    ' The first entry after the cellXfs tag becomes the pending entry chk1 to
                    ' chk3; every later entry is compared with it.
                    chk1 = readxml(rdf)
                    chk2 = readxml(rdf)
                    chk3 = readxml(rdf)
                End If
                wtf.WriteLine(wkline2)
            Else
                ' Example: entries A, A, B write A only when B arrives; an equal entry leaves the
                ' pending one in place and is dropped. Only the first two tags decide equality, so
                ' entries that differ only in their third tag count as duplicates.
                wk1 = readxml(rdf)
                wk2 = readxml(rdf)
                wk3 = readxml(rdf)
                'チェック処理。同じものがあればそのままコピー。なければ新しい行のデータとする
                If StrComp(chk1, wk1, CompareMethod.Text) <> 0 Or StrComp(chk2, wk2, CompareMethod.Text) <> 0 Then
                    wtf.WriteLine(chk1)
                    wtf.WriteLine(chk2)
                    wtf.WriteLine(chk3)
                    chk1 = wk1
                    chk2 = wk2
                    chk3 = wk3
                    filecount += 1
                End If
                ' Once the pending entry is </cellXfs>, it and the two tags after it are written
                ' with the rest of that line, and the scan ends.
                If InStr(chk1, "</cellXfs>", CompareMethod.Text) <> 0 Then
                    wtf.WriteLine(chk1)
                    wtf.WriteLine(chk2)
                    wtf.WriteLine(chk3)
                    chk1 = rdf.ReadLine
                    wtf.WriteLine(chk1)
                    Exit Do
                End If
            End If
        Loop

        ' The count line is written after the copied markup, at the end of new_styles.xml.
        wtf.WriteLine("count=" & filecount.ToString)
        rdf.Close()
        wtf.Close()

        Return True

ERR_SUB:
        rdf.Close()
        wtf.Close()
        Return False
    End Function

    ''' <summary>
    ''' Copies org_sharedStrings.xml to xl/sharedStrings.xml one character at a time, passing markup
    ''' through and rebuilding the text of each &lt;t&gt; element. Text without $Z is written back
    ''' as a plain &lt;t&gt;; text with $U/$S...$Z markers is split into &lt;r&gt; runs with their
    ''' own sizes and the font chosen by MOJI_STYLE. Returns False on any error.
    ''' </summary>
    Function Excel_cnv() As Boolean

        On Error GoTo ERR_SUB

        ChDrive(Path_Exe)
        ChDir(Path_Exe)

        'スタイルシートの用意
        Dim rdf As System.IO.StreamReader
        Dim wtf As System.IO.StreamWriter


        Dim wkline, wkline2, tmpc As String
        Dim chksw As Boolean = False
        Dim wkpos As Integer
        Dim wk1, wk2 As String
        Dim MojiStyleChkFlg As String


        ' Every run names one of two fonts: the first one when MOJI_STYLE equals it, otherwise the
        ' second.
        If MOJI_STYLE = "ＭＳ ゴシック" Then
            MojiStyleChkFlg = "<rFont val=""ＭＳ ゴシック"" />"
        Else
            MojiStyleChkFlg = "<rFont val=""ＭＳ 明朝"" />"
        End If

        rdf = My.Computer.FileSystem.OpenTextFileReader("Excel_Xlsx/org_sharedStrings.xml", System.Text.Encoding.GetEncoding("UTF-8"))
        wtf = My.Computer.FileSystem.OpenTextFileWriter("Excel_Xlsx/xl/sharedStrings.xml",
                False,
                System.Text.Encoding.GetEncoding("UTF-8"))

        wkline2 = ""
        wk1 = ""
        chksw = False

        Do While rdf.EndOfStream = False
            'データが存在する間ループする
            wkline = ""
            ' wkline2 is a sliding window of the last three characters. Outside text, the window's
            ' first character is written as it slides out, so output trails input by three
            ' characters. "<t>" or "<t " switches to collecting into wk1, and those three window
            ' characters are never written because the replacement tag is written whole.
            wkline = Convert.ToChar(rdf.Read())

            If chksw = True Then
                wk1 = wk1 & wkline
            End If
            wkline2 = wkline2 & wkline
            wkline2 = Right(wkline2, 3)
            ' <t> <t が出てくればデータ本番が始まる
            If StrComp(wkline2, "<t>", CompareMethod.Text) = 0 Or StrComp(wkline2, "<t ", CompareMethod.Text) = 0 Then
                chksw = True
            End If
            ' Length 3 is checked because just after a reset the window holds fewer characters and
            ' nothing may be written yet.
            If chksw = False And Len(wkline2) = 3 Then
                wtf.Write(Left(wkline2, 1))

            End If
            ' At "/t>", wk1 holds the element text plus "</t>". A "<t " opening also left
            ' xml:space="preserve"> in front of it, which is 21 characters, and the last 4
            ' characters are the closing tag; both are cut off.
            If StrComp(wkline2, "/t>", CompareMethod.Text) = 0 Then
                'データ終了
                If InStr(wk1, "space=""preserve""", CompareMethod.Binary) <> 0 Then
                    wk1 = Right(wk1, Len(wk1) - 21)
                End If
                wk1 = Left(wk1, Len(wk1) - 4)
                ' Text without $Z is written as a single <t>. A leading "'=" is turned back into
                ' "=", undoing the apostrophe Make_XlsFile_Wide put in front of matrix text that
                ' starts with "=" so it was stored as text.
                If InStr(wk1, "$Z", CompareMethod.Text) = 0 Then
                    ' $Z が無ければそのまま出力
                    If StrComp(Left(wk1, 2), "'=", CompareMethod.Text) = 0 Then wk1 = Replace(wk1, "'=", "=")

                    ' Text with a leading or trailing space is written with xml:space="preserve"
                    ' so the space is kept.
                    If Left(wk1, 1) = " " Or Right(wk1, 1) = " " Then
                        wtf.Write("<t xml:space=""preserve"">" & wk1 & "</t>")
                    Else
                        wtf.Write("<t>" & wk1 & "</t>")
                    End If
                Else
                    ' Example "H$S2 $ZO": the text before the first "$" ("H") becomes a body-size
                    ' run. The letter after "$" picks the next run, U for a superscript at
                    ' intUFontSz and any other letter for a run at intSFontSz without vertAlign.
                    ' That run's text "2 " runs to the next "$", and skipping it plus "$Z" leaves
                    ' "O", written as the last body-size run.
                    Do While True
                        If Len(wk1) = 0 Then Exit Do
                        wkpos = InStr(wk1, "$", CompareMethod.Text)
                        If wkpos = 0 Then
                            wk2 = wk1
                        Else
                            wk2 = Left(wk1, wkpos - 1)
                        End If
                        ' wkpos 1 means the text starts with "$", so there is no body text to
                        ' write before the marker.
                        If wkpos <> 1 Then
                            wtf.WriteLine("<r>")
                            wtf.WriteLine("<rPr>")
                            ' Body runs use intFontSz / 10 rounded to a whole point, so 120 gives
                            ' 12.
                            wtf.WriteLine("<sz val=""" & Format(intFontSz / 10, "0") & """ />")
                            wtf.WriteLine(MojiStyleChkFlg)
                            wtf.WriteLine("<family val=""3"" />")
                            wtf.WriteLine("<charset val=""128"" />")
                            wtf.WriteLine("</rPr>")
                            ' Run text has "<" and ">" escaped before it is placed in the run.
                            wk2 = Replace(wk2, "<", "&lt;")
                            wk2 = Replace(wk2, ">", "&gt;")
                            wkline = "<t xml:space=""preserve"">" & wk2 & "</t>"
                            wtf.WriteLine(wkline)
                            wtf.WriteLine("</r>")
                        End If
                        If wkpos = 0 Then Exit Do
                        wk1 = Mid(wk1, wkpos + 1, Len(wk1))

                        wk2 = Left(wk1, 1)
                        wk1 = Mid(wk1, 2, Len(wk1) - 1)

                        ' After "$" and its letter are cut off, wk1 begins with the run text,
                        ' which ends at the next "$", the one of "$Z".
                        If wk2 = "U" Then
                            wtf.WriteLine("<r>")
                            wtf.WriteLine("<rPr>")
                            wtf.WriteLine("<vertAlign val=""superscript"" />")
                            wtf.WriteLine("<sz val=""" & Format(intUFontSz, "0") & """ />")

                            wtf.WriteLine(MojiStyleChkFlg)
                            wtf.WriteLine("<family val=""3"" />")
                            wtf.WriteLine("<charset val=""128"" />")
                            wtf.WriteLine("</rPr>")
                            wkpos = InStr(wk1, "$", CompareMethod.Text)
                            wk2 = Left(wk1, wkpos - 1)
                            wk2 = Replace(wk2, "<", "&lt;")
                            wk2 = Replace(wk2, ">", "&gt;")
                            wkline = "<t xml:space=""preserve"">" & wk2 & "</t>"
                            wtf.WriteLine(wkline)
                            wtf.WriteLine("</r>")

                        Else
                            wtf.WriteLine("<r>")
                            wtf.WriteLine("<rPr>")
                            ' The size is written with one decimal, so intSFontSz 5.5 stays 5.5
                            ' and 6 becomes 6.0.
                            wtf.WriteLine("<sz val=""" & Format(intSFontSz, "0.0") & """ />")
                            wtf.WriteLine(MojiStyleChkFlg)
                            wtf.WriteLine("<family val=""3"" />")
                            wtf.WriteLine("<charset val=""128"" />")
                            wtf.WriteLine("</rPr>")
                            wkpos = InStr(wk1, "$", CompareMethod.Text)
                            wk2 = Left(wk1, wkpos - 1)
                            wk2 = Replace(wk2, "<", "&lt;")
                            wk2 = Replace(wk2, ">", "&gt;")
                            wkline = "<t xml:space=""preserve"">" & wk2 & "</t>"
                            wtf.WriteLine(wkline)
                            wtf.WriteLine("</r>")

                        End If
                        ' Skips the run text plus the two characters "$Z"; Mid is 1-based, so
                        ' Len(wk2) + 3 is the first character after them.
                        wk1 = Mid(wk1, Len(wk2) + 3, Len(wk1) - 3)

                    Loop

                End If

                ' Resets for the next element. Emptying the window means the three characters
                ' after "</t>" are held back before writing resumes.
                chksw = False
                wk1 = ""
                wkline2 = ""
            End If
        Loop
        ' The final window still holds two characters that were not written (its first one was),
        ' so they are written after the loop.
        wkline2 = Right(wkline2, 2)
        wtf.Write(wkline2)
        rdf.Close()
        wtf.Close()
        Return (True)
ERR_SUB:
        rdf.Close()
        wtf.Close()
        Return (False)
    End Function

    ''' <summary>
    ''' Reads PRN_PICT and, for pages PAGE_START to PAGE_END, draws each block's BETA, HATCH, LINE,
    ''' CIRCLE and LABEL records through GDI into META_FILE/&lt;block&gt;.emf, and lists PICTURE
    ''' records in META_FILE/&lt;block&gt;bmp.tmp; Make_XlsFile_Wide later attaches both by block
    ''' number. sw1 records whether the current block drew anything, and a block that drew nothing
    ''' loses its EMF when the next BLOCK or the end of file arrives. Returns False on error or
    ''' cancel.
    ''' </summary>
    Function make_meta(ByVal PAGE_ALL As Integer,
                       ByVal PAGE_START As Integer, ByVal PAGE_END As Integer) As Boolean

        Dim rc As RECT
        Dim rc2 As RECT2
        Dim ln1 As String
        Dim wkstr As String
        Dim wkbno, wkint As Integer
        Dim prvbno As Integer
        Dim f_in As System.IO.StreamReader
        Dim f_out As System.IO.StreamWriter
        Dim sw1 As Boolean
        Dim f0, f1, f2, f3, f4 As Single        ' 1.2.0
        Dim i1, i2, i3, i4, i5 As Integer
        Dim l1 As Boolean
        Dim cx, cy, rx, ry As Single
        Dim pts As Integer
        Dim h1, h2 As Single
        Dim w1, w2, w3 As Double
        Dim wp() As POINTAPI
        Dim jN As Integer
        Dim ly As String
        Dim pic(100) As PICT
        Dim wki, f10 As Integer
        Dim jn2(100) As Integer
        Dim ch1 As String
        Dim str1 As String
        Dim strFile As String
        Dim px, py, pw, ph As Double
        Dim penB, penG, penR As Integer
        Dim brsB, brsG, brsR As Integer
        Dim wkc1, wkc2, wkc3 As Integer

        On Error GoTo ERR_SUB

        ' フォルダー，ファイル座標整理 Start -->

        ChDrive(Path_Exe)
        ChDir(Path_Exe)
        frm1.Show()
        frm1.Refresh()
        frm1.Cansel_SW = False
        frm1.ProgressBar1.Maximum = PAGE_ALL
        frm1.ProgressBar1.Minimum = 0
        frm1.Label1.Text = "Page 1/" & Format(PAGE_ALL, "")
        frm1.Label2.Text = "画像処理実行中…"
        frm1.Text = "コンバート処理 ViewAEC2007 → Excel2007"
        frm1.Refresh()
        sw1 = True
        ' pic and jn2 start with 101 slots and grow by 100 whenever their counters pass the
        ' current bound.
        wki = 100
        f10 = 0
        jN = 100
        i4 = 0
        pic(0).Bno = -1

        'PPS側で作成されたゴミが残っている場合を考慮して削除
        For Each deleteFiles As String In
           My.Computer.FileSystem.GetFiles(
               "META_FILE",
               FileIO.SearchOption.SearchTopLevelOnly,
               "*.*")
            ' Files are deleted permanently so each run starts with an empty META_FILE, including
            ' stale bmp.tmp files, which are opened for appending and would otherwise keep old
            ' lines.
            My.Computer.FileSystem.DeleteFile(deleteFiles, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently)
        Next

        '読み込み用ファイルを開く（日本語を含む場合の文字コードを指定）
        f_in = My.Computer.FileSystem.OpenTextFileReader(
            "PRN_PICT",
            System.Text.Encoding.GetEncoding("shift_jis"))
        ' l1 is True while a metafile is open on Mhdc.
        l1 = False
        Do

            ' 1行読み込む
            ln1 = f_in.ReadLine
            ' 終了の場合
            If ln1 = Nothing Then Exit Do

            ' str_read is called repeatedly on the same line, and each call yields the next field,
            ' so the order of the calls below must match the record layout.
            wkstr = str_read(ln1)

            ' The progress bar value doubles as the page counter: it rises by one at each PAGE
            ' record, so records after the k-th PAGE belong to page k, and records before the
            ' first one belong to page 0.
            If wkstr = "PAGE" Then
                ' ＰAGE数 予定にカウント
                frm1.ProgressBar1.Increment(1)
                frm1.Label1.Text = "Page " & Format(CInt(frm1.ProgressBar1.Value + 1), "") & "/" & Format(PAGE_ALL, "")
                frm1.Refresh()
            End If

            ' 画像変換指定ページ範囲
            If (frm1.ProgressBar1.Value >= PAGE_START And
                    frm1.ProgressBar1.Value <= PAGE_END) Then

                Select Case wkstr
                    Case "BLOCK"
                        ' Both display switches are read only to step past them; the block number
                        ' and rectangle are what the metafile needs.
                        wkbno = CInt(Val(str_read(ln1)))
                        rc.left = CInt(Val(str_read(ln1)))
                        rc.Top = CInt(Val(str_read(ln1)))
                        rc.Right = CInt(Val(str_read(ln1)))
                        rc.Bottom = CInt(Val(str_read(ln1)))
                        wkint = CInt(Val(str_read(ln1)))          ' ブロック枠表示スイッチ(1:あり，0:なし)
                        wkint = CInt(Val(str_read(ln1)))          ' タイトル行表示スイッチ(1:あり，0:なし)
                        ' Closing the previous metafile writes its file; DeleteEnhMetaFile frees
                        ' only the handle, so the file stays on disk for Make_XlsFile_Wide.
                        If l1 Then
                            hemf = CloseEnhMetaFile(Mhdc)
                            DeleteEnhMetaFile(hemf)
                            SelectObject(Mhdc, OldPen)
                            DeleteObject(NewPen)
                        End If
                        ' sw1 False means the previous block drew nothing, so its EMF is removed
                        ' and Make_XlsFile_Wide finds no image for it. sw1 starts True, so the
                        ' first BLOCK deletes nothing.
                        If sw1 Then
                            If l1 Then
                                jn2(i4) = prvbno
                                i4 = i4 + 1
                                If i4 > jN Then
                                    jN = jN + 100
                                    ReDim Preserve jn2(jN)
                                End If
                            End If
                            sw1 = False
                        Else
                            ly = "META_FILE/" & Format(prvbno, "") & ".emf"
                            If My.Computer.FileSystem.FileExists(ly) Then
                                My.Computer.FileSystem.DeleteFile(ly)
                            End If
                        End If
                        prvbno = wkbno
                        l1 = True
                        ' Meta 開始
                        rc2.left = 0
                        rc2.Top = 0
                        ' The bounds height is the block height times 10, so Top 100 and Bottom
                        ' 500 give 4000; a negative height is clamped to 0.
                        rc2.Bottom = CInt((rc.Bottom - rc.Top) * 10)
                        If rc2.Bottom < 0 Then rc2.Bottom = 0  ' 1.3.0 対応
                        ' The bounds width comes from the paper width less Page_RECT's two sides,
                        ' on the same times-10 scale.
                        rc2.Right = CInt(((mmPaperW * 10) - (Page_RECT.Right + Page_RECT.left)) * 10)
                        ly = "META_FILE/" & Format(wkbno, "") & ".emf"
                        Mhdc = CreateEnhMetaFile(0, ly, rc2, 0)
                        ' In mapping mode 3 the y axis points up, so every y coordinate below is
                        ' multiplied by -10 to draw downward from the block's top.
                        SetMapMode(Mhdc, 3)
                        'MM_LOMETRIC=2
                        'MM_HIMETRIC=3
                        'MM_ISOTROPIC=7
                        NewPen = CreatePen(PS_SOLID, 20, RGB(0, 0, 0))
                        OldPen = SelectObject(Mhdc, NewPen)

                        ' The cached pen state is set to match the black pen just selected: Line_W
                        ' 2 matches a width of 2 × 10, so a following record with these settings
                        ' does not rebuild the pen.
                        Line_S = 0
                        Line_W = 2
                        Line_R = 0 : Line_G = 0 : Line_B = 0

                    Case "BETA"
                        pts = CInt(Val(str_read(ln1)))
                        penB = CInt(Val(str_read(ln1)))
                        penG = CInt(Val(str_read(ln1)))
                        penR = CInt(Val(str_read(ln1)))
                        brsB = CInt(Val(str_read(ln1)))
                        brsG = CInt(Val(str_read(ln1)))
                        brsR = CInt(Val(str_read(ln1)))
                        ' Pen and brush colours are read in blue, green, red order. pts point
                        ' lines follow, each with a leading field, then x and y. x moves from
                        ' block-relative to margin-relative and is scaled by 10: x 50 in a block
                        ' at left 300 with MarginLeft 200 gives (50 + 300 - 200) × 10 = 1500.
                        ReDim wp(pts - 1)
                        For i1 = 0 To pts - 1
                            ln1 = f_in.ReadLine

                            If ln1 = Nothing Then Exit For
                            wkstr = str_read(ln1)
                            wp(i1).x = CInt(Val(str_read(ln1)))
                            wp(i1).y = CInt(Val(str_read(ln1)) * -10)
                            wp(i1).x = CInt((wp(i1).x + rc.left - MarginLeft) * 10)
                        Next
                        SelectObject(Mhdc, OldPen) : DeleteObject(NewPen)
                        NewPen = CreatePen(PS_SOLID, 10, RGB(penR, penG, penB))
                        OldPen = SelectObject(Mhdc, NewPen)
                        ' Setting the cache to 99 makes the next HATCH see a change and rebuild
                        ' its pen, unless its style and width are also 99.
                        Line_S = 99
                        Line_W = 99
                        ' Polgon 描画
                        i3 = 0 : f0 = 1
                        NewBrush = CreateSolidBrush(RGB(brsR, brsG, brsB))
                        OldBrush = SelectObject(Mhdc, NewBrush)
                        ' The polygon is outlined with the width-10 pen in the record's pen colour
                        ' and filled with the solid brush; the brush is deselected and deleted
                        ' straight after.
                        Polygon(Mhdc, wp, pts)
                        SelectObject(Mhdc, OldBrush)
                        DeleteObject(NewBrush)

                        sw1 = True

                    Case "HATCH"
                        pts = CInt(Val(str_read(ln1)))
                        i5 = CInt(Val(str_read(ln1)))
                        i3 = CInt(Val(str_read(ln1))) : f0 = CSng(Val(str_read(ln1)))
                        ReDim wp(pts - 1)
                        For i1 = 0 To pts - 1
                            ln1 = f_in.ReadLine

                            If ln1 = Nothing Then Exit For
                            wkstr = str_read(ln1)
                            wp(i1).x = CInt(Val(str_read(ln1)))
                            wp(i1).y = CInt(Val(str_read(ln1)) * -10)
                            wp(i1).x = CInt((wp(i1).x + rc.left - MarginLeft) * 10)
                        Next
                        ' Pen 変更
                        If i3 <> Line_S Or f0 <> Line_W Or Line_R <> 0 Or Line_G <> 0 Or Line_B <> 0 Then
                            ' The pen is rebuilt only when style, width or colour changes; Line_S
                            ' to Line_B cache the current one.
                            SelectObject(Mhdc, OldPen)
                            DeleteObject(NewPen)
                            Select Case i3
                                Case 0
                                    ' Solid pens take width f0 × 10, so 2 gives 20; the dotted and
                                    ' dashed styles use width 0.
                                    NewPen = CreatePen(PS_SOLID, f0 * 10, RGB(0, 0, 0))
                                Case 1
                                    NewPen = CreatePen(PS_DOT, 0, RGB(0, 0, 0))
                                Case 2
                                    NewPen = CreatePen(PS_DASH, 0, RGB(0, 0, 0))
                                Case 3
                                    NewPen = CreatePen(PS_DASHDOT, 0, RGB(0, 0, 0))
                                Case 4
                                    NewPen = CreatePen(PS_DASHDOTDOT, 0, RGB(0, 0, 0))
                                Case 5
                                    ' No outline is drawn.
                                    NewPen = CreatePen(PS_NULL, 0, RGB(0, 0, 0))
                                Case Else
                                    NewPen = CreatePen(PS_SOLID, f0 * 10, RGB(0, 0, 0))
                            End Select
                            OldPen = SelectObject(Mhdc, NewPen)
                            ' Line_W stores the width as an integer, so a fractional f0 such as
                            ' 1.5 never equals it and rebuilds the pen on every HATCH.
                            Line_S = i3 : Line_W = CInt(f0) : Line_R = 0 : Line_G = 0 : Line_B = 0
                        End If
                        ' Hatch Brush
                        Select Case i5
                            Case 2
                                NewBrush = CreateHatchBrush(HS_HORIZONTAL, RGB(0, 0, 0))
                            Case 3
                                NewBrush = CreateHatchBrush(HS_VERTICAL, RGB(0, 0, 0))
                            Case 4
                                NewBrush = CreateHatchBrush(HS_FDIAGONAL, RGB(0, 0, 0))
                            Case 5
                                NewBrush = CreateHatchBrush(HS_BDIAGONAL, RGB(0, 0, 0))
                            Case 6
                                NewBrush = CreateHatchBrush(HS_CROSS, RGB(0, 0, 0))
                            Case 7
                                NewBrush = CreateHatchBrush(HS_DIAGCROSS, RGB(0, 0, 0))
                        End Select
                        ' Only codes 2 to 7 created a brush, so only they select it and later
                        ' delete it; any other code fills with whatever brush is already selected.
                        If i5 >= 2 And i5 <= 7 Then OldBrush = SelectObject(Mhdc, NewBrush)
                        ' Polgon 描画
                        Polygon(Mhdc, wp, pts)
                        If i5 >= 2 And i5 <= 7 Then SelectObject(Mhdc, OldBrush) : DeleteObject(NewBrush)

                        sw1 = True

                    Case "LINE"
                        f1 = CSng(Val(str_read(ln1))) : f2 = CSng(Val(str_read(ln1)) * -10)
                        f3 = CSng(Val(str_read(ln1))) : f4 = CSng(Val(str_read(ln1)) * -10)
                        i3 = CInt(Val(str_read(ln1))) : f0 = CSng(Val(str_read(ln1)))
                        wkc1 = CInt(Val(str_read(ln1)))
                        wkc2 = CInt(Val(str_read(ln1)))
                        wkc3 = CInt(Val(str_read(ln1)))
                        ' Only x values get the block and margin shift here; y values were already
                        ' negated and scaled by 10 when read.
                        f1 = CSng((f1 + rc.left - MarginLeft) * 10)
                        f3 = CSng((f3 + rc.left - MarginLeft) * 10)
                        ' Line_Wmf receives the style, the width as an integer and the three
                        ' colour fields as read.
                        Line_Wmf(f1, f2, f3, f4, i3, CInt(f0), wkc1, wkc2, wkc3)

                        sw1 = True

                    Case "CIRCLE"
                        cx = CSng(Val(str_read(ln1))) : cy = CSng(Val(str_read(ln1)))
                        rx = CSng(Val(str_read(ln1))) : ry = CSng(Val(str_read(ln1)))
                        h1 = CSng(Val(str_read(ln1))) : h2 = CSng(Val(str_read(ln1)))
                        i3 = CInt(Val(str_read(ln1))) : f0 = CSng(Val(str_read(ln1)))

                        ' The bounding box is the centre minus and plus the radii. Example: centre
                        ' (100, 50) with radii 20 gives x from 80 to 120 and y from -300 to -700,
                        ' before the x shift.
                        f1 = cx - rx : f2 = CSng(-(cy - ry) * 10)
                        f3 = cx + rx : f4 = CSng(-(cy + ry) * 10)
                        f1 = CSng((f1 + rc.left - MarginLeft) * 10)
                        f3 = CSng((f3 + rc.left - MarginLeft) * 10)

                        ' h1 and h2 are passed to Arc_Wmf unchanged.
                        Arc_Wmf(f1, f2, f3, f4, h1, h2, i3, CInt(f0))

                        sw1 = True

                    Case "LABEL"

                        f1 = CSng(Val(str_read(ln1)))
                        f2 = CSng(Val(str_read(ln1)) * -10)
                        w1 = Val(str_read(ln1)) * 10
                        w3 = Val(str_read(ln1)) * 10
                        w2 = Val(str_read(ln1))
                        ' The label text is the remainder of the line with its first and last
                        ' characters, the quotes, removed.
                        wkstr = Right(ln1, Len(ln1) - 1)
                        wkstr = Left(wkstr, Len(wkstr) - 1)
                        ' Both sizes were scaled by 10 and are now divided by 2.834645669291339,
                        ' which equals 72 / 25.4, the same ratio that gives FontSz: a size of 12
                        ' becomes 120 / 2.8346 = 42.33, FontSz's value for 12 point.
                        w1 = w1 / 2.834645669291339
                        w3 = w3 / 2.834645669291339
                        f1 = CSng((f1 + rc.left - MarginLeft) * 10)
                        ' Only x gets the block and margin shift; the third size field w2 is
                        ' passed unscaled.
                        Txt_Rt90_Wmf(wkstr, f1, f2, CInt(w1), CInt(w3), w2)

                        sw1 = True

                    Case "PICTURE"
                        ' Two fields after the size are read into ch1 and passed over. The
                        ' position is shifted like drawn x values but divided by 10 instead of
                        ' multiplied, and y, width and height are divided by 10 as well.
                        pic(f10).Bno = wkbno
                        pic(f10).left = CInt(Val(str_read(ln1)))
                        pic(f10).Top = CInt(Val(str_read(ln1)))
                        pic(f10).Width = CInt(Val(str_read(ln1)))
                        pic(f10).height = CInt(Val(str_read(ln1)))
                        ch1 = str_read(ln1)
                        ch1 = str_read(ln1)
                        wkstr = Right(ln1, Len(ln1) - 1)
                        wkstr = Left(wkstr, Len(wkstr) - 1)
                        px = pic(f10).left
                        py = pic(f10).Top
                        pw = pic(f10).Width
                        ph = pic(f10).height
                        str1 = wkstr
                        px = (px + rc.left - MarginLeft) / 10
                        py = py / 10
                        pw = pw / 10
                        ph = ph / 10
                        ' ＢＭＰ用一時ファイル作成
                        strFile = Path_Exe & "/META_FILE/" & Format(wkbno, "") & "bmp.tmp"
                        ' One file per block number, one line appended for each picture of that
                        ' block, with positions and sizes in mm. PICTURE does not set sw1, so a
                        ' block holding only pictures loses its metafile, while its pictures are
                        ' still attached from this file.
                        f_out = My.Computer.FileSystem.OpenTextFileWriter(
                            strFile,
                            True,
                            System.Text.Encoding.GetEncoding("shift_jis"))
                        ' Each line is x, y, width, height and the picture string, which
                        ' Make_XlsFile_Wide reads back with str_read in the same order.
                        ln1 = Format(px, "") & "," & Format(py, "") & "," & Format(pw, "") & "," & Format(ph, "") & "," & Format(str1, "")
                        'ファイルに書き込む
                        f_out.WriteLine(ln1)
                        '閉じる
                        f_out.Close()
                        f_out.Dispose()
                        ' f10 counts pictures across all blocks, not per block.
                        f10 = f10 + 1
                        If f10 > wki Then
                            wki = wki + 100
                            ReDim Preserve pic(wki)
                        End If
                End Select
            End If

            ' DoEvents lets the progress form handle a cancel click between records. On cancel the
            ' open metafile is closed, the form is closed and disposed, and False is returned,
            ' which Excel_mode treats as a quiet exit.
            System.Windows.Forms.Application.DoEvents()
            If frm1.Cansel_SW Then
                f_in.Close()
                If l1 Then
                    hemf = CloseEnhMetaFile(Mhdc)
                    DeleteEnhMetaFile(hemf)
                End If
                frm1.Close()
                frm1.Dispose()
                Return False
            End If

        Loop
        ' End of file 終了時の処理
        If l1 Then
            '　ＥＭＦファイルクローズ
            hemf = CloseEnhMetaFile(Mhdc)
            ' The last block's metafile is closed here because no further BLOCK record arrives to
            ' close it.
            DeleteEnhMetaFile(hemf)
        End If

        ' The last block is checked the same way a BLOCK record checks the one before it.
        If sw1 = False Then
            ly = "META_FILE/" & Format(prvbno, "") & ".emf"
            If My.Computer.FileSystem.FileExists(ly) Then
                My.Computer.FileSystem.DeleteFile(ly)
            End If
        End If

        f_in.Close()      ' ファイルクローズ
        ' ＰＧプログレスバーを消す
        frm1.ProgressBar1.Value = 0

        ' Resetting the progress bar above lets Make_XlsFile_Wide count its own pages from 0.
        Return (True)
' The reader and any open metafile are closed before returning False; the form is left open for
' Excel_mode's error message.
ERR_SUB:
        If f_in IsNot Nothing Then f_in.Close()
        If l1 Then
            hemf = CloseEnhMetaFile(Mhdc)
            DeleteEnhMetaFile(hemf)
        End If
        Return (False)
    End Function

    ''' <summary>
    ''' Builds the workbook from PRN_CHAR with XlsxCreator. Text records are gathered into 101 line
    ''' buffers of 192 half-width positions for the current block. A BLOCK or PAGE record flushes
    ''' them to column 0, attaches that block's EMF and pictures, and advances the row position by
    ''' the block's height. MATRIX records are written at once as merged, aligned and framed cells,
    ''' and pages are grouped nPageSheet per sheet. Returns 0 after saving, -1 on error or cancel.
    ''' </summary>
    Public Function Make_XlsFile_Wide(ByVal PAGE_ALL As Integer, ByVal PAGE_START As Integer, ByVal PAGE_END As Integer) As Integer

        Dim f_in As System.IO.StreamReader  ' ファイル名
        Dim f_ou As System.IO.StreamWriter  ' ファイル名
        Dim InFil As String     ' 入力ファイル名
        Dim buffer As String ' 入力用文字列
        Dim wkStr As String
        Dim strMoji As String
        Dim headStr As String
        Dim tailStr As String
        Dim Stx(10) As Double
        Dim WkStc(10) As String
        Dim CharFont(100) As String
        Dim LineSwDT(6) As Integer
        Dim TRow As Integer
        Dim TColjoin As Integer
        '------------------------------------------
        Dim LinePosX As Integer     '書込む文字列の開始行カラム位置
        Dim LinePosY As Integer     '書込む文字列の開始行位置
        '------------------------------------------
        Dim LineStartPosY As Integer ' 行がスタートする行位置
        Dim LineWkPosX As Integer ' 文字配置用の文字位置(半角文字単位) px
        Dim LinePosJoinCol As Integer ' 行に設定できるマージまでのカラム数
        Dim LineWkPosJoinCol As Integer ' 文字配置時の変数）
        Dim wpC As Integer
        Dim CntData(100) As Integer              'その行にあるデータ数
        Dim LineSw(100) As UeSita
        Dim ClTop As Integer
        Dim InFilS As String
        Dim ind As Integer
        Dim StPRowInd As Integer
        Dim EdPRowInd As Integer
        Dim BlkSt As Integer
        Dim wkBlkMinLine As Integer      ' 本来の１ブロック枠内に占める行数
        Dim wpCnt As Integer
        Dim EmfFil As String
        Dim bmp As String
        Dim wf As System.IO.StreamReader  ' 入力ファイル名
        Dim lbuff As String
        Dim wki As Integer
        Dim bmpX, bmpY, bmpRX, bmpRY As Double
        Dim bmpInd As Integer
        Dim LineJoinRowCnt As Integer
        Dim wkPSt, PLen, i1 As Integer
        Dim wkM, wkM2, wkM3 As String
        'wkd1 = 要素
        'wkd2 = 扱う配列
        Dim wkd1, wkd2 As Integer
        Dim wk1() As Integer
        Dim wstr As String
        Dim bmyO, bmyC As Double
        Dim tmpln As String
        Dim i2 As Integer
        Dim wkAllPSt, wkLPSt As Integer
        Dim wkBlkPage As Integer
        Dim fsz As Integer
        Dim sw1 As Boolean
        Dim iw1 As Integer
        Dim ColJoinSt As Integer
        Dim ColJoinSet() As Integer
        Dim ColJoinMerge() As Integer
        Dim ColInd As Integer
        Dim wzc1 As Integer
        Dim wki1 As Integer

        Dim XJoin As Integer

        Dim wkBlkEle As String
        Dim Xwk As Integer                   '書込む文字列の位置(半角文字単位)
        Dim Ywk As Integer                   '書込む文字列の行(半角文字単位)
        Dim i As Integer
        Dim TextStr As String
        Dim yen1 As String
        Dim yen2 As String
        Dim xls As XlsxCreator
        Dim wsh1 As Boolean
        Dim Mno As Integer       ' ActiveSheet No
        Dim PageNo As Integer    ' 入力ファイルのページ№
        Dim PageCount As Integer ' 出力したページ数
        Dim UpDownStr As String

        On Error GoTo ERR_SUB

        ' LineWidthSW selects which pair of border values is used; the values are passed unchanged
        ' to LineLeft and the other border calls.
        If LineWidthSW = 0 Then
            LineWidthDT(0) = 16777216
            LineWidthDT(1) = 33554432
        Else
            LineWidthDT(0) = 117440512
            LineWidthDT(1) = 16777216
        End If
        ' ディレクトリー移動
        ChDrive(Path_Exe)
        ChDir(Path_Exe)

        Create_SW = False

        ' 1.3.0 文字サイズ換算ミリ値取得
        FontSz = intFontSz * 25.4 / 72          ' 1P=1/72 inch 1inch=25.4mm
        TFontSz = intTFontSz * 25.4 / 72

        'フォームを表示
        frm1.Cansel_SW = False
        frm1.ProgressBar1.Maximum = PAGE_ALL
        frm1.ProgressBar1.Minimum = 0
        frm1.Label1.Text = "Page 1/" & Format(PAGE_ALL, "")
        frm1.Label2.Text = "文書ファイル作成中…"
        frm1.Refresh()


        xls = New XlsxCreator
        'EXCELオブジェクトを作る
        With xls
            ' Excelファイルをオープンする
            .OpenBook(XlsOpenS, XlsOpenO)       ' 変換雛形ファイル
            ' 空のSheetを作る
            'PPS（EMFファイルの方）からは複数の倍の数のシートを作成する
            .CopySheet(0, 1)            ' SheetのXMLを増やす
            ' Sheet 0 of the template is the pattern: every output sheet is a copy of it, and it
            ' is deleted before saving.
            .SheetNo = 1
            wsh1 = False                ' 最終ページ検査用 スイッチ
            Mno = 1                     ' 最初はシート№ = 1
            .Margin(MarginLeft / 10, 0, MarginTop / 10, MarginBottom / 10)
            ' Each sheet reserves 65 rows per page at OrgRowHeight up front; the rows left unused
            ' are deleted when the sheet is finished.
            .Pos(0, 0, 0, nPageSheet * 65).RowHeight = OrgRowHeight
            f_in = My.Computer.FileSystem.OpenTextFileReader(
                "PRN_CHAR",
                System.Text.Encoding.GetEncoding("shift_jis"))
            ' CharFont holds one line per row index as 192 spaces to be overwritten; CntData marks
            ' rows with text (2 for a title row in its own size); LineSw lists each row's
            ' superscript and subscript spans.
            For i = 0 To 100
                CharFont(i) = Space(192)
                CntData(i) = 0
                LineSw(i).Cnt = 0
            Next
            PageCount = 1
            ' PageNo numbers input pages from 1 and is compared with PAGE_START and PAGE_END;
            ' PageCount counts the pages written and drives the sheet grouping.
            PageNo = 1
            LinePosY = 0        ' 1.3.0
            LineStartPosY = 0

            Dim DataExist As Boolean
            Dim rowExist As Boolean
            Dim BlkExist As Boolean

            ' These flags decide what the next flush does; each is cleared when a flush happens or
            ' a skipped record is read.
            rowExist = False                '未出力の行データ存在するかの確認
            DataExist = False               '範囲内の文字データ存在するかの確認
            BlkExist = False                '範囲内のブロック枠存在するかの確認

            ' The first line of PRN_CHAR is read before the loop and not handled as a record.
            WkStc(0) = f_in.ReadLine
            Do
                ' 入力データ１レコード読込み処理（Start）==>
                buffer = f_in.ReadLine

                If buffer = Nothing Then Exit Do

                ' Records outside the requested pages still update Blk, Lbl and Mat and consume
                ' matrix lines, and PAGE still advances PageNo; wkStr is then cleared, so none of
                ' the in-range handlers below run for them.
                wkStr = str_read(buffer)
                ' 指定されたページより小さかったらその間の処理は飛ばす
                ' 画像変換指定ページ範囲
                If (PageNo < PAGE_START Or
                    PageNo > PAGE_END) Then

                    ' 文字データを蓄える
                    If wkStr = "BLOCK" Then
                        Blk.No = CLng(Val(str_read(buffer)))                    ' シート№ 改ページ管理用
                        Blk.Left = CDbl(Val(str_read(buffer)))                  ' ブロック枠 左座標
                        Blk.Top = CDbl(Val(str_read(buffer)))                   ' ブロック枠 上座標
                        Blk.Right = CDbl(Val(str_read(buffer)))                 ' ブロック枠 右座標
                        Blk.Bottom = CDbl(Val(str_read(buffer)))                ' ブロック枠 下座標
                        Blk.sw = CInt(Val(str_read(buffer)))                ' ブロック枠表示スイッチ(1:あり，0:なし)
                        Blk.TSw = CInt(Val(str_read(buffer)))               ' タイトル行表示スイッチ(1:あり，0:なし)
                        ' BlkExist False keeps a skipped block from being attached or measured at
                        ' the next flush.
                        BlkExist = False
                    ElseIf wkStr = "PAGE" Then
                        frm1.ProgressBar1.Increment(1)
                        frm1.Label1.Text = "Page " & Format(CInt(frm1.ProgressBar1.Value + 1), "") & "/" & Format(PAGE_ALL, "")
                        frm1.Refresh()

                        PageNo = PageNo + 1
                    ElseIf wkStr = "LABEL" Or wkStr = "TITLE" Then

                        Lbl.PosX = CDbl(Val(str_read(buffer)))
                        Lbl.PosY = CDbl(Val(str_read(buffer)))
                        Lbl.Sz = CDbl(Val(str_read(buffer)))
                        Lbl.dmy = CDbl(Val(str_read(buffer)))
                        Lbl.Str = Right(buffer, Len(buffer) - 1)            ' 前の"を取る
                        Lbl.Str = Left(Lbl.Str, Len(Lbl.Str) - 1)                        '後ろの"を取る

                        DataExist = False
                    ElseIf wkStr = "UMOJI" Or wkStr = "SMOJI" Then
                        Lbl.PosX = CDbl(Val(str_read(buffer)))
                        Lbl.PosY = CDbl(Val(str_read(buffer)))
                        Lbl.Str = Right(buffer, Len(buffer) - 1)            ' 前の"を取る
                        Lbl.Str = Left(Lbl.Str, Len(Lbl.Str) - 1)            '後ろの"を取る

                    ElseIf wkStr = "MATRIX" Then

                        Mat.nRow = CInt(Val(str_read(buffer)))
                        Mat.nCol = CInt(Val(str_read(buffer)))
                        Mat.IndentY = CInt(Val(str_read(buffer)))
                        Mat.PosX = CDbl(Val(str_read(buffer)))
                        Mat.RowHeight = CDbl(Val(str_read(buffer))) '単位mm

                        ' On this path the column line and one cell line per column are read and
                        ' their values discarded.
                        ReDim Mat.ColWidth(Mat.nCol)
                        buffer = f_in.ReadLine
                        WkStc(0) = Val(str_read(buffer))
                        ' カラム幅取得
                        For i1 = 0 To Mat.nCol - 1
                            Mat.ColWidth(i1) = CDbl(Val(str_read(buffer)))
                        Next
                        For i2 = 0 To Mat.nCol - 1
                            buffer = f_in.ReadLine
                            WkStc(0) = Val(str_read(buffer))
                            'セルの情報を取得
                            Stx(0) = Val(str_read(buffer))         ' 適用するカラム罫線フラグ
                            Stx(1) = Val(str_read(buffer))         ' ２カラム指定（結合指定）
                            Cel.LineSwStr = str_read(buffer)            ' "+---" 枠の状態
                            Cel.Align = CInt(Val(str_read(buffer)))             ' 文字の形式（左、中央、右寄せ）
                            Cel.width = CDbl(Val(str_read(buffer)))              ' 幅
                            Cel.Str = Right(buffer, Len(buffer) - 1)            ' 前の"を取る
                            Cel.Str = Left(Cel.Str, Len(Cel.Str) - 1)            '後ろの"を取る

                        Next
                        rowExist = False

                    End If
                    wkStr = "" '／1 更新の場合必要な文字列を含んでいないので空にしとく
                End If

                ' A BLOCK or PAGE record ends the current block, so that block's text, images and
                ' height are written before the new record is applied.
                If wkStr = "BLOCK" Or wkStr = "PAGE" Then
                    ' 行単位で処理する
                    ' データが存在してたら
                    If DataExist Then
                        For i = 0 To 99         ' 行数
                            ' Each row with text becomes one cell string: Set_UpDown_String widens
                            ' the superscript and subscript spans, and Set_UpDown_String_addEle
                            ' wraps them in $U/$S...$Z markers, which Excel_cnv turns into runs
                            ' after saving. Row index i lands on sheet row i + LineStartPosY +
                            ' LinePosY - 1.
                            If CntData(i) > 0 Then
                                ' シートの行単位にデータを変換してはめ込む

                                UpDownStr = Set_UpDown_String(CharFont(i), LineSw(i))
                                UpDownStr = Set_UpDown_String_addEle(UpDownStr, LineSw(i))

                                .Pos(0, i + LineStartPosY + LinePosY - 1).Attr.FontName = MOJI_STYLE
                                .Pos(0, i + LineStartPosY + LinePosY - 1).Str = RTrim(UpDownStr)
                                '2022.12.24
                                If CntData(i) > 1 Then          ' タイトルを含む行なので高さのに変更する
                                    ' CntData 2 marks a TITLE in a size other than the body's, so
                                    ' that row gets TreeRowHeight and the title point size.
                                    .Pos(0, i + LineStartPosY + LinePosY - 1).RowHeight = TreeRowHeight
                                    .Pos(0, i + LineStartPosY + LinePosY - 1).Attr.FontName = MOJI_STYLE
                                    .Pos(0, i + LineStartPosY + LinePosY - 1).Attr.FontPoint = intTFontSz / 10
                                End If
                                For j As Integer = 0 To LineSw(i).Cnt - 1
                                    wkBlkEle = Format(Mno, "") & "," & Format(i + LineStartPosY + LinePosY, "") &
                                                    ",1" & "," & Format(LineSw(i).StM(j), "") &
                                                    "," & Format(LineSw(i).Ln(j), "") &
                                                    "," & Format(LineSw(i).sw(j), "")
                                Next

                            End If
                        Next
                    End If

                    If BlkExist Then
                        ' ブロック枠内にメタデータが存在していれば添付する
                        EmfFil = Path_Exe & "/META_FILE/" & Format(Blk.No, "") & ".emf"
                        ' Dir returns an empty string when the file is missing, as it is for
                        ' blocks whose EMF make_meta deleted because they drew nothing.
                        If Dir(EmfFil, FileAttribute.Normal) <> "" Then
                            ' Xlsファイルにデータ転記する
                            .ScaleMode = 6      ' ｍｍ単位にする
                            ' The EMF is anchored at the block's first row and offset by
                            ' EmfIndentX. Its width is the paper width less Page_RECT's sides, its
                            ' height the block height, and both are multiplied by the per-font
                            ' EmfScale factors.
                            .Pos(0, LineStartPosY + LinePosY).Drawing.AddImage(
                                EmfFil, EmfIndentX, (0.1), EmfIndentX + CDbl(mmPaperW - ((Page_RECT.left + Page_RECT.Right) * 0.1)) * EmfScaleW,
                                CDbl((Blk.Bottom - Blk.Top) * 0.1) * EmfScaleH,
                                CDbl(mmPaperW - (Page_RECT.left + Page_RECT.Right) * 0.1) * EmfScaleW,
                                CDbl((Blk.Bottom - Blk.Top) * 0.1) * EmfScaleH)
                        End If
                        'ビットマップのテキストデータがあれば
                        bmp = Path_Exe & "/META_FILE/" & Format(Blk.No, "") & "bmp.tmp"
                        If Dir(bmp, FileAttribute.Normal) <> "" Then
                            wf = My.Computer.FileSystem.OpenTextFileReader(
                            bmp,
                            System.Text.Encoding.GetEncoding("shift_jis"))
                            ' Each line of the bmp.tmp file written by make_meta holds x, y,
                            ' width, height and a picture path; the picture spans (x, y) to (x +
                            ' width, y + height), scaled like the EMF.
                            Do While wf.EndOfStream = False
                                lbuff = wf.ReadLine()
                                bmpX = CDbl(Val(str_read(lbuff)))
                                bmpY = CDbl(Val(str_read(lbuff)))
                                bmpRX = CDbl(Val(str_read(lbuff)))
                                bmpRY = CDbl(Val(str_read(lbuff)))
                                wstr = str_read(lbuff)
                                ' Xlsファイルにビットマップ添付
                                .Pos(0, LineStartPosY + LinePosY).Drawing.AddImage(wstr, bmpX * EmfScaleW, bmpY * EmfScaleH, (bmpX + bmpRX) * EmfScaleW, (bmpY + bmpRY) * EmfScaleH)
                            Loop
                            wf.Close()
                            wf.Dispose()
                        End If
                    End If
                    ' マトリクスがあればマトリクス行数も計算に組み込む
                    If BlkExist Then
                        ' The next block starts below this one: the block height is turned into
                        ' rows of FontSz, except that matrix rows count one each and a title row
                        ' counts one after TFontSz is removed. Example at 12 point (FontSz 42.33):
                        ' height 400 with no matrix and no title gives Int(9.45 + 0.5001) = 9
                        ' rows; with a 3-row matrix of RowHeight 50 it gives Int(5.91 + 0.5001) +
                        ' 3 = 9.
                        If rowExist Then
                            If Blk.TSw = 1 Then
                                LineStartPosY = LineStartPosY + Int((Blk.Bottom - Blk.Top - TFontSz - (Mat.nRow * Mat.RowHeight)) / FontSz + 0.5001) + Mat.nRow + 1
                            Else
                                LineStartPosY = LineStartPosY + Int((Blk.Bottom - Blk.Top - (Mat.nRow * Mat.RowHeight)) / FontSz + 0.5001) + Mat.nRow
                            End If
                        Else
                            If Blk.TSw = 1 Then
                                LineStartPosY = LineStartPosY + Int((Blk.Bottom - Blk.Top - TFontSz) / FontSz + 0.5001) + 1
                            Else
                                LineStartPosY = LineStartPosY + Int((Blk.Bottom - Blk.Top) / FontSz + 0.5001)
                            End If
                        End If
                    End If

                    ' Clears the buffers so the next block's text starts from blank lines.
                    For i = 0 To 100
                        CharFont(i) = Space(192)
                        CntData(i) = 0
                        LineSw(i).Cnt = 0
                    Next
                    DataExist = False               '範囲内の文字データ存在するかの確認
                    rowExist = False                'マトリクス等の未出力の行数有るか
                End If

                If wkStr = "BLOCK" Then

                    ' タイトル，計量器等（文字列）のデータを行ごとに蓄える

                    Blk.No = CLng(Val(str_read(buffer)))                    ' シート№ 改ページ管理用
                    Blk.Left = CDbl(Val(str_read(buffer)))                  ' ブロック枠 左座標
                    Blk.Top = CDbl(Val(str_read(buffer)))                   ' ブロック枠 上座標
                    Blk.Right = CDbl(Val(str_read(buffer)))                 ' ブロック枠 右座標
                    Blk.Bottom = CDbl(Val(str_read(buffer)))                ' ブロック枠 下座標
                    Blk.sw = CInt(Val(str_read(buffer)))                ' ブロック枠表示スイッチ(1:あり，0:なし)
                    Blk.TSw = CInt(Val(str_read(buffer)))               ' タイトル行表示スイッチ(1:あり，0:なし)
                    ' テキストエリアの最初の文字開始位置を検索

                    StPRowInd = Int(((Blk.Left - MarginLeft) * 2) / FontSz + 0.5001)

                    BlkExist = True
                End If

                If wkStr = "PAGE" Then
                    ' LinePosY accumulates the rows of finished pages on the current sheet, and
                    ' the page break goes below them at the last printable column.
                    LinePosY = LinePosY + LineStartPosY

                    .Pos(OrgCols - 1, LinePosY).Break = True
                    frm1.ProgressBar1.Increment(1)
                    frm1.Label1.Text = "Page " & Format(CInt(frm1.ProgressBar1.Value + 1), "") & "/" & Format(PAGE_ALL, "")
                    frm1.Refresh()
                    If wsh1 = False Then        ' 最終ページの検出用（Excel操作の最後の後始末用）
                        wsh1 = True
                        wkAllPSt = PageNo
                    End If
                    wkLPSt = PageNo
                    ' A new sheet starts after every nPageSheet pages unless this is the last
                    ' requested page. Example with nPageSheet 2 and pages 1 to 5: sheets are named
                    ' Page 1～2 and Page 3～4 here, and Page 5～5 after the loop; wkAllPSt takes the
                    ' page number at the first PAGE after each new sheet.
                    If PageNo < PAGE_END Then sw1 = True Else sw1 = False
                    If PageCount Mod nPageSheet = 0 And sw1 = True Then
                        wkBlkEle = "Page " & Format(wkAllPSt, "0") & "～" & Format(PageNo, "0")
                        .SheetName = wkBlkEle
                        wsh1 = False        ' 最終ページ検出用（Excel操作の最後の後始末用）　リセット
                        ' Reserved rows beyond those used are deleted before moving on; the new
                        ' sheet is copied from template sheet 0 and given fresh reserved rows and
                        ' margins.
                        .RowDelete(LinePosY, nPageSheet * 65 - LinePosY - 1)      ' ページシート内指定ページの行を削除
                        LinePosY = 0
                        Mno += 1
                        .CopySheet(0, Mno, "sheet" & Mno)
                        .SheetNo = Mno
                        .Margin(MarginLeft / 10, 0, MarginTop / 10, MarginBottom / 10)
                        .Pos(0, 0, 0, nPageSheet * 65).RowHeight = OrgRowHeight
                    End If
                    PageNo = PageNo + 1
                    PageCount = PageCount + 1            ' ページカウント
                    ' Block number, position and size are cleared after a page; TSw keeps the last
                    ' block's value.
                    Blk.No = -1
                    Blk.Left = 0
                    Blk.Top = 0
                    Blk.Right = 0
                    Blk.Bottom = 0
                    LineStartPosY = 0
                ElseIf wkStr = "LABEL" Or wkStr = "TITLE" Then
                    ' タイトル，計量器等（文字列）のデータを行ごとに蓄える
                    Lbl.PosX = CDbl(Val(str_read(buffer)))
                    Lbl.PosY = CDbl(Val(str_read(buffer)))
                    Lbl.Sz = CDbl(Val(str_read(buffer)))
                    Lbl.dmy = CDbl(Val(str_read(buffer)))
                    Lbl.Str = Right(buffer, Len(buffer) - 1)            ' 前の"を取る
                    Lbl.Str = Left(Lbl.Str, Len(Lbl.Str) - 1)                        '後ろの"を取る
                    ' Empty text is ignored. A LABEL's row is PosY divided by FontSz and rounded,
                    ' shifted when the block has a title in its own size; a TITLE always goes to
                    ' row 1. Example with FontSz 42.33 and TFontSz 49.39 (14 point): PosY 130
                    ' gives row 3 either way, since Int(3.07 + 0.5001) = 3 and Int(1.90 + 0.5001)
                    ' + 1 = 3.
                    If Lbl.Str <> "" Then
                        If wkStr = "LABEL" Then
                            If Blk.TSw = 1 And intFontSz <> intTFontSz Then
                                wkd1 = Int((Lbl.PosY - TFontSz) / FontSz + 0.5001) + 1
                            Else
                                wkd1 = Int(Lbl.PosY / FontSz + 0.5001)
                            End If
                        Else
                            wkd1 = 1
                        End If
                        ' 文字列を行に合わせて格納スタート。
                        wkPSt = Int(((Lbl.PosX - MarginLeft) * 2) / FontSz + 0.5001)
                        CntData(wkd1) = 1

                        ' The byte column wkPSt counts two half-width positions per FontSz: PosX
                        ' 300 with MarginLeft 200 gives Int(4.72 + 0.5001) = 5. The line keeps its
                        ' part before wkPSt and its part after wkPSt plus the text's length, with
                        ' the text placed between them.
                        wkM = LeftB(CharFont(wkd1), wkPSt)
                        wkM2 = MidB(CharFont(wkd1), wkPSt + 1 + LenBB(Lbl.Str))

                        CharFont(wkd1) = wkM & Lbl.Str & wkM2

                        If wkStr = "TITLE" And intTFontSz <> intFontSz Then CntData(wkd1) = 2   ' タイトルがあり，ラベル文字と異なるサイズであればタイトル行にセット(ご本人に確認済 2023.02.23)
                        DataExist = True                '範囲内の文字データ存在するかの確認
                    End If
                ElseIf wkStr = "UMOJI" Or wkStr = "SMOJI" Then
                    ' 信号検索用文字の格納
                    Lbl.PosX = CDbl(Val(str_read(buffer)))
                    Lbl.PosY = CDbl(Val(str_read(buffer)))
                    Lbl.Str = Right(buffer, Len(buffer) - 1)            ' 前の"を取る
                    Lbl.Str = Left(Lbl.Str, Len(Lbl.Str) - 1)          '後ろの"を取る

                    ' Placed like a LABEL, and also recorded in LineSw for its row: byte column
                    ' St, length Ln, and sw 1 for UMOJI or 2 for SMOJI.
                    If Lbl.Str <> "" Then
                        If Blk.TSw = 1 And intFontSz <> intTFontSz Then
                            wkd1 = Int((Lbl.PosY - TFontSz) / FontSz + 0.5001) + 1
                        Else
                            wkd1 = Int(Lbl.PosY / FontSz + 0.5001)
                        End If
                        wkPSt = Int(((Lbl.PosX - MarginLeft) * 2) / FontSz + 0.5001)
                        CntData(wkd1) = 1
                        wkM = LeftB(CharFont(wkd1), wkPSt)
                        wkM2 = MidB(CharFont(wkd1), wkPSt + 1 + LenBB(Lbl.Str))

                        CharFont(wkd1) = wkM & Lbl.Str & wkM2

                        ' The four arrays grow together by one slot per span, so index Cnt is
                        ' always valid before Cnt is increased.
                        ReDim Preserve LineSw(wkd1).St(LineSw(wkd1).Cnt)
                        ReDim Preserve LineSw(wkd1).Ln(LineSw(wkd1).Cnt)
                        ReDim Preserve LineSw(wkd1).sw(LineSw(wkd1).Cnt)
                        ReDim Preserve LineSw(wkd1).StM(LineSw(wkd1).Cnt)
                        LineSw(wkd1).St(LineSw(wkd1).Cnt) = wkPSt
                        LineSw(wkd1).Ln(LineSw(wkd1).Cnt) = LenB(Lbl.Str)
                        If wkStr = "UMOJI" Then
                            LineSw(wkd1).sw(LineSw(wkd1).Cnt) = 1
                        Else
                            LineSw(wkd1).sw(LineSw(wkd1).Cnt) = 2
                        End If
                        LineSw(wkd1).Cnt = LineSw(wkd1).Cnt + 1
                        DataExist = True                '範囲内の文字データ存在するかの確認
                    End If
                ElseIf wkStr = "MATRIX" Then

                    Mat.nRow = CInt(Val(str_read(buffer)))
                    Mat.nCol = CInt(Val(str_read(buffer)))
                    Mat.IndentY = CInt(Val(str_read(buffer)))
                    Mat.PosX = CDbl(Val(str_read(buffer)))
                    Mat.RowHeight = CDbl(Val(str_read(buffer))) '単位mm

                    ReDim Mat.ColWidth(Mat.nCol)
                    ReDim Mat.nColJoin(Mat.nCol)
                    buffer = f_in.ReadLine
                    WkStc(0) = Val(str_read(buffer))
                    ' カラム幅取得
                    For i1 = 0 To Mat.nCol - 1
                        Mat.ColWidth(i1) = CDbl(Val(str_read(buffer)))
                        ' 文字数を計算
                        If ColWidthSw = 0 Then
                            Mat.nColJoin(i1) = Int((Mat.ColWidth(i1) * 2) / FontSz + 0.5001)
                        Else
                            Mat.nColJoin(i1) = Int(Mat.ColWidth(i1) / FontSz + 0.5001)
                        End If
                    Next

                    ReDim RowDt.ColDt(Mat.nCol)
                    ReDim RowDt.JointSt(Mat.nCol)
                    ReDim RowDt.JointEd(Mat.nCol)

                    ' rowExist makes the next flush count the matrix rows in the block's height.
                    rowExist = True

                    ' StCol uses the same half-width or full-width counting as nColJoin, so the
                    ' cell columns line up with the matrix start.
                    If ColWidthSw = 0 Then
                        'xls出力用一時変数
                        Mat.StCol = Int((Mat.PosX + Blk.Left - MarginLeft) / FontSz * 2 + 0.5001)
                    Else
                        Mat.StCol = Int((Mat.PosX + Blk.Left - MarginLeft) / FontSz + 0.5001)
                    End If

                    ' シート転記のスタート行開始位置
                    wpCnt = LineStartPosY + Mat.IndentY + LinePosY
                    ' セルの行数分繰り返し
                    For i1 = 0 To Mat.nRow - 1
                        'スタート位置の初期化
                        wpC = Mat.StCol
                        ' マトリクス行の高さをセット
                        If MatRowHeightSw Then
                            ' Matrix rows start IndentY rows below the block's first row on the
                            ' current sheet; each gets MatRowHeight when a rate other than 10 was
                            ' given.
                            .Pos(wpC, wpCnt + i1).RowHeight = MatRowHeight
                        Else
                            .Pos(wpC, wpCnt + i1).RowHeight = OrgRowHeight
                        End If
                        ' セルの列数だけ繰り返し
                        Dim ic1 As Integer

                        For i2 = 0 To Mat.nCol - 1

                            ' Each matrix row is followed by nCol cell lines: a leading field, two
                            ' flag fields, the frame string, the alignment, the width and the
                            ' quoted text.
                            buffer = f_in.ReadLine
                            WkStc(0) = Val(str_read(buffer))
                            'セルの情報を取得
                            Stx(0) = Val(str_read(buffer))         ' 適用するカラム罫線フラグ
                            Stx(1) = Val(str_read(buffer))         ' ２カラム指定（結合指定）
                            RowDt.ColDt(i2).LineSwStr = str_read(buffer)            ' "+---" 枠の状態
                            RowDt.ColDt(i2).Align = CInt(Val(str_read(buffer)))             ' 文字の形式（左、中央、右寄せ）
                            RowDt.ColDt(i2).width = CDbl(Val(str_read(buffer)))              ' 幅
                            RowDt.ColDt(i2).Str = Right(buffer, Len(buffer) - 1)            ' 前の"を取る
                            RowDt.ColDt(i2).Str = Left(RowDt.ColDt(i2).Str, Len(RowDt.ColDt(i2).Str) - 1)     '後ろの"を取る
                            RowDt.JointSt(i2) = -1
                            RowDt.JointEd(i2) = -1
                        Next
                        ' Scanning from the right, a run of "@" cells joins the nearest cell to
                        ' its left: with cells A, @, @, B, cell 0 gets JointSt 0 and JointEd 2,
                        ' and B keeps -1.
                        i2 = Mat.nCol - 1
                        Do While i2 >= 0
                            If RowDt.ColDt(i2).Str = "@" Then
                                ColJoinSt = i2 - 1
                                For ic1 = ColJoinSt To 0 Step -1
                                    If RowDt.ColDt(ic1).Str <> "@" Then Exit For
                                Next
                                RowDt.JointSt(ic1) = ic1
                                RowDt.JointEd(ic1) = i2
                                i2 = ic1 - 1
                            Else
                                i2 = i2 - 1
                            End If
                        Loop
                        ' "@" cells are skipped. Every other cell covers its own nColJoin columns,
                        ' or the sum over its joined range, merged from wpC; wpC then moves past
                        ' them.
                        For i2 = 0 To Mat.nCol - 1
                            If RowDt.ColDt(i2).Str <> "@" Then
                                'スタート位置が更新されるごとに 0行0カラムの時のようにMergeCellsを呼び出す
                                If RowDt.JointSt(i2) = -1 Then
                                    wzc1 = Mat.nColJoin(i2)
                                Else
                                    wzc1 = 0
                                    For iw1 = RowDt.JointSt(i2) To RowDt.JointEd(i2)
                                        wzc1 = wzc1 + Mat.nColJoin(iw1)
                                    Next
                                End If
                                ' With cells A, @, @, B and nColJoin 5 each, A merges 15 sheet
                                ' columns from StCol, and B starts 15 columns later.
                                .Pos(wpC, wpCnt + i1, wpC + wzc1 - 1, wpCnt + i1).Attr.MergeCells = True
                                ' 文字列の最後のスペースを除去
                                If RowDt.ColDt(i2).Align = 1 Then
                                    ' Trailing spaces are trimmed for left alignment, both ends
                                    ' for centre, and leading spaces for right.
                                    RowDt.ColDt(i2).Str = RTrim(RowDt.ColDt(i2).Str)
                                ElseIf RowDt.ColDt(i2).Align = 4 Then
                                    RowDt.ColDt(i2).Str = Trim(RowDt.ColDt(i2).Str)
                                ElseIf RowDt.ColDt(i2).Align = 7 Then
                                    RowDt.ColDt(i2).Str = LTrim(RowDt.ColDt(i2).Str)
                                End If
                                ' Text starting with "=" gets a leading apostrophe so it is stored
                                ' as text; Excel_cnv later turns "'=" back into "=".
                                If Mid(RowDt.ColDt(i2).Str, 1, 1) = "=" Then RowDt.ColDt(i2).Str = "'" & RowDt.ColDt(i2).Str
                                .Pos(wpC, wpCnt + i1).Attr.FontName = MOJI_STYLE
                                .Pos(wpC, wpCnt + i1).Str = RowDt.ColDt(i2).Str

                                If RowDt.ColDt(i2).Align = 1 Then           ' 左詰め
                                    .Pos(wpC, wpCnt + i1, wpC + wzc1 - 1, wpCnt + i1).Attr.HorizontalAlignment = JalvoRia.ExcelCreator.HorizontalAlignment.Left
                                ElseIf RowDt.ColDt(i2).Align = 4 Then           ' 中央詰め
                                    .Pos(wpC, wpCnt + i1, wpC + wzc1 - 1, wpCnt + i1).Attr.HorizontalAlignment = JalvoRia.ExcelCreator.HorizontalAlignment.Center
                                ElseIf RowDt.ColDt(i2).Align = 7 Then           ' 右詰め
                                    .Pos(wpC, wpCnt + i1, wpC + wzc1 - 1, wpCnt + i1).Attr.HorizontalAlignment = JalvoRia.ExcelCreator.HorizontalAlignment.Right
                                End If
                                ' Alignment, font size and borders are set on the whole merged
                                ' range, while the text goes only to its first cell.
                                .Pos(wpC, wpCnt + i1, wpC + wzc1 - 1, wpCnt + i1).Attr.VerticalAlignment = JalvoRia.ExcelCreator.VerticalAlignment.Middle

                                ' 文字サイズの指定
                                .Pos(wpC, wpCnt + i1, wpC + wzc1 - 1, wpCnt + i1).Attr.FontPoint = intMFontSz

                                ' Frame digits 3 to 6 give left, bottom, right and top, and digits
                                ' 1 and 2 the two diagonals; 0 draws nothing, 1 to 4 use
                                ' LineWidthDT(0), and above 4 use LineWidthDT(1). Example:
                                ' "001500" draws a left border with LineWidthDT(0) and a bottom
                                ' border with LineWidthDT(1).
                                LineSwDT(0) = CInt(Val(Mid(RowDt.ColDt(i2).LineSwStr, 3, 1)))
                                LineSwDT(1) = CInt(Val(Mid(RowDt.ColDt(i2).LineSwStr, 4, 1)))
                                LineSwDT(2) = CInt(Val(Mid(RowDt.ColDt(i2).LineSwStr, 5, 1)))
                                LineSwDT(3) = CInt(Val(Mid(RowDt.ColDt(i2).LineSwStr, 6, 1)))

                                LineSwDT(4) = CInt(Val(Mid(RowDt.ColDt(i2).LineSwStr, 1, 1)))
                                LineSwDT(5) = CInt(Val(Mid(RowDt.ColDt(i2).LineSwStr, 2, 1)))


                                If LineSwDT(0) > 4 Then
                                    .Pos(wpC, wpCnt + i1, wpC + wzc1 - 1, wpCnt + i1).Attr.LineLeft(LineWidthDT(1), xlColor.Black)        ' ファイン
                                ElseIf LineSwDT(0) > 0 Then
                                    .Pos(wpC, wpCnt + i1, wpC + wzc1 - 1, wpCnt + i1).Attr.LineLeft(LineWidthDT(0), xlColor.Black)        ' 細線
                                End If

                                If LineSwDT(1) > 4 Then
                                    .Pos(wpC, wpCnt + i1, wpC + wzc1 - 1, wpCnt + i1).Attr.LineBottom(LineWidthDT(1), xlColor.Black)        ' ファイン
                                ElseIf LineSwDT(1) > 0 Then
                                    .Pos(wpC, wpCnt + i1, wpC + wzc1 - 1, wpCnt + i1).Attr.LineBottom(LineWidthDT(0), xlColor.Black)        ' 細線
                                End If


                                If LineSwDT(2) > 4 Then
                                    .Pos(wpC, wpCnt + i1, wpC + wzc1 - 1, wpCnt + i1).Attr.LineRight(LineWidthDT(1), xlColor.Black)        ' ファイン
                                ElseIf LineSwDT(2) > 0 Then
                                    .Pos(wpC, wpCnt + i1, wpC + wzc1 - 1, wpCnt + i1).Attr.LineRight(LineWidthDT(0), xlColor.Black)        ' 細線
                                End If

                                If LineSwDT(3) > 4 Then
                                    .Pos(wpC, wpCnt + i1, wpC + wzc1 - 1, wpCnt + i1).Attr.LineTop(LineWidthDT(1), xlColor.Black)        ' ファイン
                                ElseIf LineSwDT(3) > 0 Then
                                    .Pos(wpC, wpCnt + i1, wpC + wzc1 - 1, wpCnt + i1).Attr.LineTop(LineWidthDT(0), xlColor.Black)        ' 細線
                                End If

                                If LineSwDT(4) > 4 Then
                                    .Pos(wpC, wpCnt + i1, wpC + wzc1 - 1, wpCnt + i1).Attr.LineLeftUp(LineWidthDT(1), xlColor.Black)        ' ファイン
                                ElseIf LineSwDT(4) > 0 Then
                                    .Pos(wpC, wpCnt + i1, wpC + wzc1 - 1, wpCnt + i1).Attr.LineLeftUp(LineWidthDT(0), xlColor.Black)        ' 細線
                                End If

                                If LineSwDT(5) > 4 Then
                                    .Pos(wpC, wpCnt + i1, wpC + wzc1 - 1, wpCnt + i1).Attr.LineRightUp(LineWidthDT(1), xlColor.Black)        ' ファイン
                                ElseIf LineSwDT(5) > 0 Then
                                    .Pos(wpC, wpCnt + i1, wpC + wzc1 - 1, wpCnt + i1).Attr.LineRightUp(LineWidthDT(0), xlColor.Black)        ' 細線
                                End If
                                ' wpC advances even when no border or alignment was set, so the
                                ' next cell starts right after this cell's merged range.
                                wpC = wpC + wzc1
                            End If
                        Next
                    Next

                End If

                ' DoEvents lets the form handle a cancel click; the loop then ends with the book
                ' still open.
                System.Windows.Forms.Application.DoEvents()
                If frm1.Cansel_SW Then Exit Do
            Loop

            ' End of file 終了時の処理
            f_in.Close()      ' ファイルクローズ
            '---------------
            ' 最終ページのかたずけ処理
            '---------------
            If frm1.Cansel_SW Then
                ' On cancel the book is closed without saving, the form is closed, and -1 is
                ' returned.
                .CloseBook(False)
                xls.Dispose()
                frm1.Close()
                frm1.Dispose()
                Return -1
            End If
            ' The last sheet is named from the first and last pages it received and trimmed of
            ' unused reserved rows.
            wkBlkEle = "Page " & Format(wkAllPSt, "0") & "～" & Format(wkLPSt, "0")
            .SheetName = wkBlkEle
            .RowDelete(LinePosY, (nPageSheet * 65) - LinePosY - 1)
            ' Sheet 0, the template every page sheet was copied from, is removed so only page
            ' sheets are saved by CloseBook(True).
            .DeleteSheet(0, 1)

            .CloseBook(True)
        End With
        xls.Dispose()
        Create_SW = True
        Return (0)
' Any error closes the input and disposes the creator, and -1 is returned.
ERR_SUB:
        If f_in IsNot Nothing Then f_in.Close()
        If xls IsNot Nothing Then xls.Dispose()
        Return (-1)

    End Function

    ''' <summary>
    ''' Prepares a row's superscript and subscript spans before markers are added. Each span's byte
    ''' column becomes a position through cntMidMbcs, the spans are sorted by column, and a space is
    ''' inserted after every character inside each span, a full-width one after a double-byte
    ''' character. Ln becomes the padded byte length and later StM values move right by the bytes
    ''' added, so USInfo then describes the returned string; a row with no spans is returned
    ''' unchanged.
    ''' </summary>
    Public Function Set_UpDown_String(ByVal WkStr As String, ByRef USInfo As UeSita) As String

        Dim i As Integer, i1 As Integer
        Dim j As Integer
        Dim wkInfo As UeSita
        Dim wkStrR As String    ' 返り値
        Dim wkStrc As String
        Dim wkStrc1 As String
        Dim wkStrc2 As String
        Dim wI As Integer

        ' 事前処理
        If USInfo.Cnt = 0 Then
            Set_UpDown_String = WkStr
            Exit Function
        End If

        ' 全行を対象に重なりチェック　１Byte単位で文字数を戻す（１Byteは１文字　２Byteは１文字として取扱う）
        ' 重なりはないと思うが念のため
        For i = 0 To USInfo.Cnt - 1
            USInfo.StM(i) = cntMidMbcs(WkStr, USInfo.St(i))
        Next
        ' データ配列を開始位置順に並び替え　同じ値がある場合を何かの方法で表現しておく（ソートは最小値を検索し先頭行と入れ替える）
        For i = 0 To USInfo.Cnt - 2
            ' A selection-style sort: St, Ln, sw and StM are swapped together so the four arrays
            ' stay aligned.
            For i1 = i To USInfo.Cnt - 1
                If USInfo.St(i) > USInfo.St(i1) Then
                    j = USInfo.St(i)
                    USInfo.St(i) = USInfo.St(i1)
                    USInfo.St(i1) = j
                    j = USInfo.Ln(i)
                    USInfo.Ln(i) = USInfo.Ln(i1)
                    USInfo.Ln(i1) = j
                    j = USInfo.sw(i)
                    USInfo.sw(i) = USInfo.sw(i1)
                    USInfo.sw(i1) = j
                    j = USInfo.StM(i)
                    USInfo.StM(i) = USInfo.StM(i1)
                    USInfo.StM(i1) = j
                End If
            Next
        Next

        ' メモリの設定　##MainのBufferにデータセット　BufferのチェックはMainのメモリ設定部分で行う
        j = 1
        ' wkInfo keeps the positions and lengths from before padding, used to cut pieces from the
        ' unpadded WkStr, while USInfo is updated to describe the padded result.
        ReDim wkInfo.StM(USInfo.Cnt)
        ReDim wkInfo.Ln(USInfo.Cnt)
        wkInfo.Cnt = USInfo.Cnt
        For i = 0 To USInfo.Cnt - 1
            wkInfo.StM(i) = USInfo.StM(i)
            wkInfo.Ln(i) = USInfo.Ln(i)
        Next

        'ＢＹＴＥ対応
        wkStrR = ""
        For i = 0 To USInfo.Cnt - 1
            wkStrc1 = MidB2(WkStr, j, wkInfo.StM(i) - j)
            wkStrc2 = MidB2(WkStr, wkInfo.StM(i), wkInfo.Ln(i))
            wkStrc = ""
            ' Example: the span "2" becomes "2 ", so its Ln goes from 1 to 2, wI is 1, and every
            ' later StM moves right by 1.
            For i1 = 1 To Len(wkStrc2)
                If LenB(Mid(wkStrc2, i1, 1)) = 2 Then
                    wkStrc = wkStrc & Mid(wkStrc2, i1, 1) & "　"
                Else
                    wkStrc = wkStrc & Mid(wkStrc2, i1, 1) & " "
                End If
            Next
            wkStrR = wkStrR & wkStrc1 & wkStrc
            ' j moves to just after the span in the unpadded string, where the next piece of plain
            ' text begins.
            j = wkInfo.StM(i) + wkInfo.Ln(i)
            USInfo.Ln(i) = LenB(wkStrc)       'Byte単位で文字数を戻す
            wI = LenB(wkStrc) - LenB(wkStrc2)

            For i1 = i + 1 To USInfo.Cnt - 1
                USInfo.StM(i1) = USInfo.StM(i1) + wI
            Next i1
        Next
        ' Appends whatever follows the last span unchanged.
        wkStrR = wkStrR & MidB(WkStr, j)
        Set_UpDown_String = wkStrR
    End Function

    ''' <summary>
    ''' Wraps each span described by USInfo in $U or $S and a closing $Z, copying the text between
    ''' spans unchanged. It relies on the sorted, shifted StM and Ln left by Set_UpDown_String.
    ''' Example: "H2 O" with one sw 2 span at position 2 of length 2 becomes "H$S2 $ZO".
    ''' </summary>
    Public Function Set_UpDown_String_addEle(ByVal WkStr As String, ByRef USInfo As UeSita) As String

        Dim i As Integer
        Dim wkStrR As String    ' 返り値
        Dim ind As Integer

        ' 事前処理
        If USInfo.Cnt = 0 Then
            Set_UpDown_String_addEle = WkStr
            Exit Function
        End If

        wkStrR = ""
        ind = 1
        ' ind is the position just after the previous span, so each step copies the plain text up
        ' to the next span.
        For i = 0 To USInfo.Cnt - 1
            'メイン文字列スタート位置から上下指定位置までの文字を格納
            wkStrR = wkStrR & MidB2(WkStr, ind, USInfo.StM(i) - ind)

            If USInfo.sw(i) = 1 Then
                wkStrR = wkStrR & "$U"                  ' 上付き
            Else
                wkStrR = wkStrR & "$S"                  ' 下付き
            End If
            wkStrR = wkStrR & MidB2(WkStr, USInfo.StM(i), USInfo.Ln(i))   ' スタート位置から長さ分の文字を追加
            wkStrR = wkStrR & "$Z"
            ind = USInfo.StM(i) + USInfo.Ln(i)
        Next
        wkStrR = wkStrR & MidB(WkStr, ind)

        Set_UpDown_String_addEle = wkStrR
    End Function

    ''' <summary>
    ''' Returns start + 1 when Str has at least start characters, and Len(Str) + 1 otherwise. Mid
    ''' counts characters, so a byte column is counted here as characters. Example: start 5 on a
    ''' 192-character line gives 6.
    ''' </summary>
    Public Function cntMidMbcs(ByVal Str As String, ByVal start As Integer) As Integer

        Dim wc1 As String
        Dim ind As Integer

        wc1 = Mid(Str, 1, start)
        ind = Len(wc1)
        cntMidMbcs = ind + 1

    End Function


End Module
