Imports System.IO.Compression
Imports System.Xml.Linq

Public Class ConvertTests
    Shared ReadOnly X As XNamespace = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
    Shared ReadOnly Xdr As XNamespace = "http://schemas.openxmlformats.org/drawingml/2006/spreadsheetDrawing"

    ''' <summary>
    ''' data/PRN_CHAR and data/PRN_PICT: three pages of print data with every record kind, at 12 point
    ''' with a 14 point title, two pages per sheet.
    ''' </summary>
    <Fact>
    Public Sub PrintDataBecomesWorkbook()
        Dim dir = NewFolder("PRN_CHAR", "PRN_PICT", "pict.png")
        Try
            SetSettings(dir, 120)
            Assert.Equal({dir & "/OUT_FILE.xlsx を作成しました"}, Boxes(Sub() Excel_mode(dir & "/OUT_FILE", 3, 1, 3)))
            Using zip = ZipFile.OpenRead(dir & "/OUT_FILE.xlsx")
                Dim part = Function(name As String) XDocument.Load(zip.GetEntry(name).Open()).Root
                Dim target = Function(rels As String, id As String) part(rels).Elements().First(Function(e) e.@Id = id).@Target.Replace("../", "")
                Dim sheets = part("xl/workbook.xml").Descendants(X + "sheet").ToArray()
                Assert.Equal({"Page 1～2", "Page 3～3"}, sheets.Select(Function(e) e.@name))
                Dim sst = part("xl/sharedStrings.xml").Elements(X + "si").ToArray()
                Dim xfs = part("xl/styles.xml").Element(X + "cellXfs").Elements().ToArray()
                Dim borders = part("xl/styles.xml").Element(X + "borders").Elements().ToArray()
                Dim sheetPath = "xl/" & target("xl/_rels/workbook.xml.rels", sheets(0).Attributes().First(Function(a) a.Name.LocalName = "id").Value)
                Dim sheet = part(sheetPath)
                Dim cells = sheet.Descendants(X + "c").Where(Function(c) c.@t = "s").ToDictionary(Function(c) c.@r, Function(c) sst(CInt(c.Value)))
                Dim cellText = Function(r As String) String.Concat(cells(r).Descendants(X + "t").Select(Function(t) t.Value))
                Dim runs = Function(r As String) String.Join("|", cells(r).Elements(X + "r").Select(
                    Function(e) e.Element(X + "t").Value & "@" & e.Descendants(X + "sz").First().@val & If(e.Descendants(X + "vertAlign").Any(), "^", "")))
                Dim border = Function(r As String) borders(CInt(xfs(CInt(sheet.Descendants(X + "c").First(Function(c) c.@r = r).@s)).@borderId))

                ' Text rows in column A at their rows (a title, an indented label), the matrix cells at
                ' their columns, trimmed by alignment and with "'=" turned back into "=".
                For Each rt In {"A1=第１章　変換の確認", "A2=本文の一行目です。ABC 123", "A5=          字下げ & <記号>",
                                "A11=表１　集計", "E12=品名", "M12=数量", "U12=金額", "E13=りんご", "M13==3", "U13=300",
                                "E14=合計", "A18=第２ページの本文"}
                    Assert.Equal(rt.Substring(rt.IndexOf("=") + 1), cellText(rt.Substring(0, rt.IndexOf("="))))
                Next
                ' Superscripts and subscripts become runs, each marked character followed by a space.
                Assert.Equal("E=mc@12|2 @9^| と H@12|2 @6.0|O@12", runs("A3"))
                Assert.Equal("記号@12|＊　@9^|は注記を示す@12", runs("A4"))
                Assert.Equal("m@12|2@9^", runs("U14"))
                Assert.Equal("14.25", sheet.Descendants(X + "row").First().@ht)
                ' Matrix cells merge over their sheet columns ("@" joins 合計 with the next cell),
                ' with the alignment and borders of their records.
                Assert.Equal({"E12:L12", "M12:T12", "U12:AJ12", "E13:L13", "M13:T13", "U13:AJ13", "E14:T14", "U14:AJ14"},
                             sheet.Descendants(X + "mergeCell").Select(Function(e) e.@ref))
                Assert.Equal({"left", "center", "right"}, {"E12", "M12", "U12"}.Select(
                    Function(r) xfs(CInt(sheet.Descendants(X + "c").First(Function(c) c.@r = r).@s)).Element(X + "alignment").@horizontal))
                Assert.Equal({"thin", "thin", "thin", "thin"}, {"left", "right", "top", "bottom"}.Select(Function(s) border("E13").Element(X + s).@style))
                Assert.Equal("1", border("E14").@diagonalDown)
                Assert.NotEqual("thin", border("E14").Element(X + "top").@style)
                ' Page breaks after each page's rows.
                Assert.Equal({"17", "37"}, sheet.Descendants(X + "brk").Select(Function(e) e.@id))
                ' Each drawing block's metafile at its block's first row, both pictures within their block.
                Dim drawing = "xl/" & target(sheetPath.Replace("worksheets/", "worksheets/_rels/") & ".rels", sheet.Element(X + "drawing").Attributes().First().Value)
                Dim anchors = part(drawing).Elements(Xdr + "twoCellAnchor").Select(
                    Function(a) a.Descendants(Xdr + "cNvPr").First().@descr.Split("."c).Last() & "@" & a.Element(Xdr + "from").Element(Xdr + "row").Value)
                Assert.Equal({"emf@0", "emf@17", "png@28", "png@28"}, anchors)
                Dim media = zip.Entries.Where(Function(e) e.FullName.StartsWith("xl/media/")).ToArray()
                Assert.Equal(3, media.Where(Function(e) e.Name.EndsWith(".emf")).Count())
                For Each e In media.Where(Function(m) m.Name.EndsWith(".emf"))
                    Dim head(43) As Byte
                    e.Open().Read(head, 0, 44)
                    Assert.Equal(" EMF", System.Text.Encoding.ASCII.GetString(head, 40, 4))
                Next
                Assert.Equal(2, media.Where(Function(e) e.Name.EndsWith(".png")).Count())
            End Using
            ' Block 4: the arc after a coloured line of the same style and width gets its own black
            ' pen, and the label goes on at full height after its "$U" character.
            Dim records = Function(kind As Integer, offset As Integer)
                              Dim emf = File.ReadAllBytes(dir & "/META_FILE/4.emf")
                              Dim found As New List(Of Integer)
                              Dim at = 0
                              Do While at < emf.Length
                                  If BitConverter.ToInt32(emf, at) = kind Then found.Add(BitConverter.ToInt32(emf, at + offset))
                                  at += BitConverter.ToInt32(emf, at + 4)
                              Loop
                              Return found
                          End Function
            Assert.Equal({0, 255, 0}, records(38, 24))
            Dim heights = records(82, 12)
            Assert.Equal(heights.First(), heights.Last())
        Finally
            DeleteFolder(dir)
        End Try
    End Sub

    ''' <summary>An unsupported font size stops with the program's message, and the cancel button stops the run; neither makes a file.</summary>
    <Theory>
    <InlineData(130, False, "文字サイズ 13 pointには対応していません。" & vbCrLf & "以下のポイントを選択し再度実行してください。" & vbCrLf & " 12point , 11point , 10point , 9point")>
    <InlineData(120, True, Nothing)>
    Public Sub RunStopsWithoutBook(fontSize As Integer, cancel As Boolean, message As String)
        Dim dir = NewFolder("PRN_CHAR", "PRN_PICT", "pict.png")
        Try
            SetSettings(dir, fontSize)
            Assert.Equal(If(message Is Nothing, {}, {message}), Boxes(Sub() Excel_mode(dir & "/OUT_FILE", 3, 1, 3), cancel))
            Assert.False(File.Exists(dir & "/OUT_FILE.xlsx"))
            Assert.Empty(Directory.GetFiles(dir & "/Excel_Xlsx"))
        Finally
            DeleteFolder(dir)
        End Try
    End Sub
End Class
