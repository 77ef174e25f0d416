Imports System.Text.RegularExpressions
Imports System.Xml.Linq

''' <summary>The rules the conversion rests on: field reading, Shift_JIS byte positions, the marking of superscript and subscript spans and their splitting into runs.</summary>
Public Class RuleTests
    ''' <summary>
    ''' str_read returns the text before the first comma and cuts that field and its comma from the
    ''' caller's line, so ",x" gives an empty field; with no comma it returns the whole line and
    ''' leaves the line unchanged.
    ''' </summary>
    <Theory>
    <InlineData("a,b,c", "a", "b,c")>
    <InlineData(",x", "", "x")>
    <InlineData("abc", "abc", "abc")>
    Public Sub StrReadTakesFieldBeforeComma(line As String, field As String, rest As String)
        Assert.Equal(field, str_read(line))
        Assert.Equal(rest, line)
    End Sub

    <Fact>
    Public Sub ShiftJisHelpersCountBytes()
        ' LenB counts Shift_JIS bytes, one for "a" and two for "あ", so 3; MidB start 2 lands on
        ' the first byte of "あ", and a start past the end gives an empty string.
        Assert.Equal(3, LenB("aあ"))
        Assert.Equal("あb", MidB("aあb", 2))
        Assert.Equal("", MidB("ab", 4))
        Assert.Equal("あ", MidB2("aあb", 2, 2))
        ' A length past the end is clamped, and LeftB 4 takes exactly two full-width characters.
        Assert.Equal("bc", MidB2("abc", 2, 10))
        Assert.Equal("あい", LeftB("あいう", 4))
    End Sub

    ''' <summary>spans: "column:bytes:kind" (kind 1 superscript, 2 subscript), in any order.</summary>
    <Theory>
    <InlineData("E=mc2 と H2O", "10:1:2,4:1:1", "E=mc2  と H2 O", "E=mc$U2 $Z と H$S2 $ZO")>
    <InlineData("記号＊は", "4:2:1", "記号＊　は", "記号$U＊　$Zは")>
    <InlineData("x10y", "1:2:1", "x1 0 y", "x$U1 0 $Zy")>
    Public Sub SpansArePaddedAndMarked(line As String, spans As String, padded As String, marked As String)
        Dim s = spans.Split(","c).Select(Function(p) p.Split(":"c).Select(AddressOf Integer.Parse).ToArray()).ToArray()
        Dim info As UeSita
        info.Cnt = s.Length
        info.St = s.Select(Function(p) p(0)).ToArray()
        info.Ln = s.Select(Function(p) p(1)).ToArray()
        info.sw = s.Select(Function(p) p(2)).ToArray()
        ReDim info.StM(info.Cnt - 1)
        ' Columns are 0-based byte offsets: in "E=mc2 と H2O" the superscript "2" is at byte 4 and,
        ' since "と" takes two bytes, the subscript "2" is at byte 10; every marked character gets
        ' a space after it, a full-width one after "＊", and spans may come unsorted.
        Assert.Equal(padded, Set_UpDown_String(line, info))
        ' Marking works on the padded text: $U or $S goes before each span and $Z after its
        ' padding.
        Assert.Equal(marked, Set_UpDown_String_addEle(padded, info))
    End Sub

    ''' <summary>runs: "text@size" per run, "^" for superscript; Nothing when Excel_cnv fails.</summary>
    <Theory>
    <InlineData("<t>plain</t>", "plain")>
    <InlineData("<t>'=A1</t>", "=A1")>
    <InlineData("<t xml:space=""preserve""> x </t>", "preserve: x ")>
    <InlineData("<t xml:space=""preserve"">  x$U2$Zy$Si$Z</t>", "  x@12|2@9^|y@12|i@6.0")>
    <InlineData("<t>$Ua$Z&lt;b</t>", "a@9^|<b@12")>
    <InlineData("<t>a$Ub$Z$Uc</t>", Nothing)>
    Public Sub SharedStringsSplitIntoRuns(t As String, runs As String)
        Dim x As XNamespace = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
        Dim dir = NewFolder()
        Try
            Directory.CreateDirectory(dir & "/Excel_Xlsx/xl")
            File.WriteAllText(dir & "/Excel_Xlsx/org_sharedStrings.xml", "<?xml version=""1.0"" encoding=""UTF-8""?><sst xmlns=""" & x.NamespaceName & """ count=""1""><si>" & t & "</si></sst>")
            ' These globals set the run sizes checked below: 120 gives 12 for plain text, 9 for
            ' superscript and 6.0 for subscript.
            intFontSz = 120 : intUFontSz = 9 : intSFontSz = 6 : MOJI_STYLE = "ＭＳ 明朝"
            ' Excel_cnv returns False when a $U has no closing $Z, as in the last case.
            Assert.Equal(runs IsNot Nothing, Excel_cnv())
            If runs Is Nothing Then Return
            Dim si = XDocument.Load(dir & "/Excel_Xlsx/xl/sharedStrings.xml").Root.Element(x + "si")
            Dim r = si.Elements(x + "r")
            Assert.Equal(runs, If(r.Any(),
                String.Join("|", r.Select(Function(e) e.Element(x + "t").Value & "@" & e.Descendants(x + "sz").First().@val & If(e.Descendants(x + "vertAlign").Any(), "^", ""))),
                If(si.Element(x + "t").Attributes().Any(), "preserve:", "") & si.Element(x + "t").Value))
            Assert.All(si.Descendants(x + "rFont"), Sub(f) Assert.Equal("ＭＳ 明朝", f.@val))
        Finally
            DeleteFolder(dir)
        End Try
    End Sub

    <Fact>
    Public Sub PictureAnchorOffsetsAreInEmu()
        Dim ms As New MemoryStream()
        Using w As New StreamWriter(ms)
            xml_png(w, 1, 50, 20, 10, 30, "png1")
        End Using
        Dim xml = Text.Encoding.UTF8.GetString(ms.ToArray())
        ' The offsets are written in EMU: 36000 and 108000 are 1 mm and 3 mm at 36000 EMU per
        ' millimetre.
        Assert.Equal({"36000", "108000"}, Regex.Matches(xml, "<wp:posOffset>(\d+)</wp:posOffset>").Cast(Of Match)().Select(Function(m) m.Groups(1).Value))
    End Sub
End Class
