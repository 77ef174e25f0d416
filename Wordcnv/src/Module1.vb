''' <summary>
''' Produces WordprocessingML body markup (paragraphs, headings, page breaks, tables and anchored
''' pictures) by writing lines to a StreamWriter, and draws lines, arcs and rotated text through GDI
''' into the device context held in Mhdc. Every XML writer reads shared module state: MOJI_STYLE
''' picks the run font, MjID_A is written as the rsid attribute value, MjID_B as the exact line
''' spacing, MjID_C as the font size and MjID_D as the character spacing of raised or lowered runs.
''' The table writers are meant to be called in order: xml_matrix_top opens the table and fills
''' cell_width, then for each row xml_matrix_row, xml_matrix_data once per cell and
''' xml_matrix_row_end, and finally xml_matrix_end. The drawing routines share a cached pen (NewPen,
''' OldPen and Line_S to Line_B), so a new pen is made only when style, width or colour changes. The
''' string helpers count positions in Shift_JIS bytes, which is the unit used by the superscript and
''' subscript offsets in USMOJI.
''' </summary>
Module Module1
    Public Path_Exe As String
    Public Const LF_FACESIZE As Short = 32
    ''' <summary>
    ''' Hatch style indices in the form CreateHatchBrush takes for its nIndex argument.
    ''' </summary>
    Public Const HS_BDIAGONAL = 3
    Public Const HS_CROSS = 4
    Public Const HS_DIAGCROSS = 5
    Public Const HS_FDIAGONAL = 2
    Public Const HS_HORIZONTAL = 0
    Public Const HS_VERTICAL = 1
    ''' <summary>
    ''' Pen style values passed to CreatePen; Line_Wmf and Arc_Wmf choose among them from their
    ''' integer line style code.
    ''' </summary>
    Public Const PS_SOLID = 0
    Public Const PS_DASH = 1
    Public Const PS_DOT = 2
    Public Const PS_DASHDOT = 3
    Public Const PS_DASHDOTDOT = 4
    Public Const PS_NULL = 5

    ''' <summary>
    ''' The A alias makes the runtime marshal MetaFileName and Description as ANSI strings, and the
    ''' bounds are passed through RECT2 because its Integer fields match the 32-bit layout of the
    ''' Win32 RECT.
    ''' </summary>
    Declare Function CreateEnhMetaFile Lib "gdi32" Alias "CreateEnhMetaFileA" (ByVal hdc As Integer, ByVal MetaFileName As String, ByRef r As RECT2, ByVal Description As String) As Integer
    Declare Function CloseEnhMetaFile Lib "gdi32" (ByVal hdc As Integer) As Integer
    Declare Function DeleteEnhMetaFile Lib "gdi32" (ByVal hemf As Integer) As Integer
    Declare Function SetMapMode Lib "gdi32" (ByVal hdc As Integer, ByVal nMapMode As Integer) As Integer
    Declare Function CreatePen Lib "gdi32" (ByVal nPenStyle As Integer, ByVal nWidth As Integer, ByVal crColor As Integer) As Integer
    Declare Function DeleteObject Lib "gdi32" (ByVal hObject As Integer) As Integer
    Declare Function SelectObject Lib "gdi32" (ByVal hdc As Integer, ByVal hObject As Integer) As Integer
    Declare Function MoveToEx Lib "gdi32" (ByVal hdc As Integer, ByVal x As Integer, ByVal y As Integer, ByRef lpPoint As POINTAPI) As Integer
    Declare Function LineTo Lib "gdi32" (ByVal hdc As Integer, ByVal x As Integer, ByVal y As Integer) As Integer
    ''' <summary>
    ''' nCount is a byte count for the ANSI string, so Txt_Rt90_Wmf passes the Shift_JIS byte length
    ''' from LenBB rather than the character count.
    ''' </summary>
    Declare Function TextOut Lib "gdi32" Alias "TextOutA" (ByVal hdc As Integer, ByVal x As Integer, ByVal y As Integer, ByVal lpString As String, ByVal nCount As Integer) As Integer
    ''' <summary>
    ''' The arguments are height, width, escapement, orientation, weight, italic, underline,
    ''' strike-out, charset, output precision, clip precision, quality, pitch and family, and face
    ''' name, in that order; Txt_Rt90_Wmf passes the escapement in tenths of a degree.
    ''' </summary>
    Declare Function CreateFont Lib "gdi32" Alias "CreateFontA" (ByVal H As Integer, ByVal W As Integer, ByVal E As Integer, ByVal O As Integer, ByVal p4 As Integer, ByVal i As Integer, ByVal u As Integer, ByVal S As Integer, ByVal C As Integer, ByVal OP As Integer, ByVal CP As Integer, ByVal Q As Integer, ByVal PAF As Integer, ByVal F As String) As Integer
    Declare Function SetBkMode Lib "gdi32" (ByVal hdc As Integer, ByVal nBkMode As Integer) As Integer
    ''' <summary>
    ''' X1..Y2 give the bounding box of the ellipse, and X3,Y3 and X4,Y4 give the points whose
    ''' radials mark where the arc starts and ends.
    ''' </summary>
    Declare Function Arc Lib "gdi32" Alias "Arc" (ByVal hdc As Integer, ByVal X1 As Integer, ByVal Y1 As Integer, ByVal X2 As Integer, ByVal Y2 As Integer, ByVal X3 As Integer, ByVal Y3 As Integer, ByVal X4 As Integer, ByVal Y4 As Integer) As Integer
    Declare Function CreateHatchBrush Lib "gdi32" (ByVal nIndex As Integer, ByVal crColor As Integer) As Integer
    Declare Function Polygon Lib "gdi32" (ByVal hdc As Integer, ByVal lpPoint() As POINTAPI, ByVal nCount As Integer) As Integer
    Declare Function Ellipse Lib "gdi32" (ByVal hdc As Integer, ByVal X1 As Integer, ByVal Y1 As Integer, ByVal X2 As Integer, ByVal Y2 As Integer) As Integer
    Declare Function CreateSolidBrush Lib "gdi32" (ByVal crColor As Integer) As Integer
    Public Expiry As FrmExpiry

    Public Const ThisApp = "Word_xxx"

    ''' <summary>
    ''' Style, width and colour of the pen currently selected into Mhdc. Line_Wmf and Arc_Wmf
    ''' compare their arguments against these values to decide whether the pen has to be recreated.
    ''' </summary>
    Public Line_S As Integer '現在のライン種類
    Public Line_W As Integer '現在の線幅
    Public Line_R As Integer '現在のラインの色
    Public Line_G As Integer '現在のラインの色
    Public Line_B As Integer '現在のラインの色

    ''' <summary>
    ''' NewPen is the pen the module created and selected. OldPen is the handle SelectObject
    ''' returned, which must be selected back before NewPen is deleted.
    ''' </summary>
    Public NewPen As Integer  'ペンのハンドル
    Public OldPen As Integer  'すでに選択されていたペンのハンドル
    Private NewBrush As Integer 'ブラシのハンドル
    Private OldBrush As Integer 'すでに選択されていたブラシのハンドル
    ''' <summary>
    ''' Device context that every drawing routine in this module draws into. It must hold a valid
    ''' handle before Line_Wmf, Arc_Wmf or Txt_Rt90_Wmf is called.
    ''' </summary>
    Public Mhdc As Integer
    Public hemf As Long

    Private meta As System.Drawing.Imaging.Metafile
    Private emfg As System.Drawing.Graphics

    ''' <summary>
    ''' When set, the next paragraph written by xml_write or xml_write2 gets pageBreakBefore, and
    ''' that writer clears the flag so only one paragraph carries the break.
    ''' </summary>
    Private repage_sw As Boolean  '改ページフラグ

    Public Title_Size As Integer  '見出しサイズ
    Public MOJI_SIZE As Single
    ''' <summary>
    ''' Face name used for GDI text in Txt_Rt90_Wmf, and compared against one fixed face string by
    ''' the XML writers to pick between two rFonts elements.
    ''' </summary>
    Public MOJI_STYLE As String
    ''' <summary>
    ''' MjID_A through MjID_D are inserted verbatim as attribute values, so each must already be
    ''' valid XML attribute text. MjID_A is the rsid, MjID_B the exact line spacing, MjID_C the w:sz
    ''' and w:szCs size, and MjID_D the w:spacing of raised or lowered runs.
    ''' </summary>
    Public MjID_A As String
    Public MjID_B As String
    Public MjID_C As String
    Public MjID_D As String

    Public Page_RECT As RECT

#Region "構造体"
    ''' <summary>
    ''' Long is 64-bit in VB.NET, so this structure does not match the Win32 RECT layout and is used
    ''' only for the module's own arithmetic, as with bb in xml_write.
    ''' </summary>
    Public Structure RECT
        Public left As Long
        Public Top As Long
        Public Right As Long
        Public Bottom As Long
    End Structure


    ''' <summary>
    ''' Integer-field rectangle that matches the Win32 RECT layout, for passing by reference to
    ''' CreateEnhMetaFile.
    ''' </summary>
    Public Structure RECT2
        Public left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure
    Public Structure POINTAPI
        Public x As Integer
        Public y As Integer
    End Structure
    ''' <summary>
    ''' Parallel arrays describe cnt raised or lowered spans. st(i) and ed(i) are 1-based Shift_JIS
    ''' byte positions into the paragraph text, and US_sw(i) selects superscript when True and
    ''' subscript otherwise. xml_write reads indices 0 to cnt-1 only.
    ''' </summary>
    Public Structure USMOJI
        Public cnt As Integer
        Public st() As Integer
        Public ed() As Integer
        Public US_sw() As Boolean '上付き下付フラグ
    End Structure
    ''' <summary>
    ''' xml_write draws the picture only when Bno equals the paragraph's b_no. left and Top are
    ''' offsets added to the paragraph box corner before they reach xml_png.
    ''' </summary>
    Public Structure PICT
        Public Bno As Integer
        Public left As Long
        Public Top As Long
        Public Width As Long
        Public height As Long
        Public fname As String
    End Structure

#End Region

#Region "文字切出し"
    ''' <summary>
    ''' Pops the first comma-separated field off rd_msg and shortens it in place. For example,
    ''' "12,34,5" returns "12" and leaves "34,5". When no comma is left, the whole string is
    ''' returned and rd_msg is not shortened, so repeated calls keep returning the last field.
    ''' </summary>
    Public Function str_read(ByRef rd_msg As String)

        Dim c As Integer

        c = InStr(rd_msg, ",")
        If c = 0 Then
            str_read = rd_msg
        Else
            str_read = Left(rd_msg, c - 1)
            rd_msg = Mid(rd_msg, c + 1)
        End If


    End Function
    '文字列のバイト長を調べます
    Public Function LenBB(ByVal sTargetStr As String) As Long
        Dim dist As Long
        dist = 0
        dist = LenB(sTargetStr)
        LenBB = dist
    End Function
    'バイト文字列を返す関数：LenB()と対になる関数
    Public Function LenB(ByVal stTarget As String) As Integer
        ' Counts bytes in Shift_JIS, so "aあ" gives 3: one byte for the ASCII letter and two for
        ' the kana.
        LenB = System.Text.Encoding.GetEncoding("Shift_JIS").GetByteCount(stTarget)
    End Function
    'バイトデータ（全体）を１オリジンの指定位置から取り出す
    Public Function MidB(ByVal stTarget As String, ByVal iStart As Integer) As String

        Dim sjis As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_JIS")
        Dim byteData() As Byte = sjis.GetBytes(stTarget)

        ' With "あいう" (6 bytes) and iStart 3, the code decodes bytes 3 to 6 as "いう". An iStart of 7
        ' gives a count of 0 and an empty result, and any iStart above 7 is caught here and also
        ' returns "". A start in the middle of a double-byte character decodes a broken first
        ' character.
        If byteData.Length - iStart + 1 < 0 Then
            MidB = ""
        Else
            MidB = sjis.GetString(byteData, iStart - 1, byteData.Length - iStart + 1)
        End If
    End Function

    '機能：便利屋関数
    '書式：「Public Function MidB2(ByVal stTarget As String, ByVal iStart As Integer, ByVal iByteSize As Integer) As String」
    '詳細：iStartは１オリジン
    Public Function MidB2(ByVal stTarget As String, ByVal iStart As Integer, ByVal iByteSize As Integer) As String

        Dim sjis As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_JIS")
        Dim byteData() As Byte = sjis.GetBytes(stTarget)

        ' The byte count is clipped to what remains after iStart. For "abcdef", MidB2(s, 3, 10)
        ' finds 6 < 12, reduces the size to 6 - 2 = 4, and returns "cdef".
        If byteData.Length < iStart - 1 + iByteSize Then
            iByteSize = byteData.Length - (iStart - 1)
        End If
        MidB2 = sjis.GetString(byteData, iStart - 1, iByteSize)
    End Function
    Public Function LeftB(ByVal stTarget As String, ByVal iByteSize As Integer) As String
        ' Takes the first iByteSize Shift_JIS bytes, so a count that splits a double-byte
        ' character cuts it in half.
        LeftB = MidB2(stTarget, 1, iByteSize)
    End Function

#End Region

#Region "ワード管理"

    Public Function MoziWrite(ByVal wk_str As System.IO.StreamWriter, ByVal txt As String, ByVal x As Integer, ByVal y As Integer, _
                              ByVal sz As Integer, ByVal pt As Integer, ByVal cr As Integer) As Boolean

        Dim i As Integer
        Dim moji As String

        For i = 1 To Len(txt)

            moji = Mid(txt, i, 1)

        Next i

        MoziWrite = True

    End Function

    ''' <summary>
    ''' Writes one body paragraph. Text runs come first, then an EMF and/or a PNG anchored picture
    ''' when this paragraph's b_no matches. moji supplies the byte ranges that become superscript or
    ''' subscript runs, and the remaining text is written as plain runs around them.
    ''' </summary>
    Public Function xml_write(ByVal wt_str As System.IO.StreamWriter, ByVal txt As String, ByVal moji As USMOJI, _
                              ByVal e_no As Integer, ByVal e_cnt As Integer, _
                              ByVal b_no As Integer, ByVal bb As RECT, ByVal jj As Integer, _
                              ByVal png_dt As PICT, ByVal p_cnt As Integer) As Boolean
        Dim st_ As String
        Dim st As String
        Dim st_zt As String
        Dim ph As String


        ' ph goes into the paragraph mark and the raised or lowered runs. st_zt is the same font
        ' with hint eastAsia and is used for the ordinary text runs.
        If MOJI_STYLE = "ＭＳ ゴシック" Then
            ph = "<w:rFonts w:ascii=""ＭＳ ゴシック"" w:eastAsia=""ＭＳ ゴシック"" w:hAnsi=""ＭＳ ゴシック"" />"
            st_zt = "<w:rFonts w:ascii=""ＭＳ ゴシック"" w:eastAsia=""ＭＳ ゴシック"" w:hAnsi=""ＭＳ ゴシック"" w:hint=""eastAsia"" />"
        Else
            ph = "<w:rFonts w:ascii=""ＭＳ 明朝"" w:eastAsia=""ＭＳ 明朝"" w:hAnsi=""ＭＳ 明朝"" />"
            st_zt = "<w:rFonts w:ascii=""ＭＳ 明朝"" w:eastAsia=""ＭＳ 明朝"" w:hAnsi=""ＭＳ 明朝"" w:hint=""eastAsia"" />"
        End If

        ' Opens w:p. Every return path below writes the matching </w:p>, so callers can place
        ' consecutive calls directly inside the body.
        wt_str.WriteLine("<w:p w:rsidR=""00474B33"" w:rsidRPr=""" & MjID_A & """ w:rsidRDefault=""00474B33"" w:rsidP=""" & MjID_A & """>")
        wt_str.WriteLine("<w:pPr>")
        wt_str.WriteLine("<w:autoSpaceDE w:val=""0"" />")
        wt_str.WriteLine("<w:autoSpaceDN w:val=""0"" />")
        ' lineRule exact pins the line pitch to MjID_B regardless of font size.
        wt_str.WriteLine("<w:spacing w:line=""" & MjID_B & """ w:lineRule=""exact"" />")
        If repage_sw Then
            wt_str.WriteLine("<w:pageBreakBefore />")
            repage_sw = False
        End If
        wt_str.WriteLine("<w:rPr>")
        wt_str.WriteLine(ph)
        wt_str.WriteLine("<w:color w:val=""000000"" />")
        wt_str.WriteLine("<w:sz w:val=""" & MjID_C & """ />")
        wt_str.WriteLine("<w:szCs w:val=""" & MjID_C & """ />")
        wt_str.WriteLine("</w:rPr>")
        wt_str.WriteLine("</w:pPr>")


        ' Empty text yields a paragraph with only its properties, which still carries the page
        ' break flag and any picture anchors below.
        If Len(txt) > 0 Then

            If moji.cnt = 0 Then
                wt_str.WriteLine("<w:r w:rsidRPr=""" & MjID_A & """>")
                wt_str.WriteLine("<w:rPr>")
                wt_str.WriteLine(st_zt)
                wt_str.WriteLine("<w:color w:val=""000000"" />")
                wt_str.WriteLine("<w:sz w:val=""" & MjID_C & """ />")
                wt_str.WriteLine("<w:szCs w:val=""" & MjID_C & """ />")
                wt_str.WriteLine("</w:rPr>")
                ' "&" is replaced first so the ampersands of &gt; and &lt; are not escaped a
                ' second time.
                txt = Replace(txt, "&", "&amp;")
                txt = Replace(txt, ">", "&gt;")
                txt = Replace(txt, "<", "&lt;")
                ' A leading or trailing space needs xml:space preserve, otherwise Word drops it
                ' when reading the w:t element.
                If Left(txt, 1) = " " Or Right(txt, 1) = " " Then
                    st_ = "<w:t xml:space=""preserve"">" & txt & "</w:t>"
                Else
                    st_ = "<w:t>" & txt & "</w:t>"
                End If
                wt_str.WriteLine(st_)

                wt_str.WriteLine("</w:r>")
            Else
                Dim ic As Integer
                Dim st_no As Integer = 1

                ' Each pass writes the plain text before span ic and then the span itself, and the
                ' pass where ic+1 equals cnt also writes the tail and leaves the loop. For "x2y"
                ' with cnt 1, st(0) 2 and ed(0) 3, the runs are "x" (bytes 1 to 1), superscript
                ' "2" (bytes 2 to 2), and tail "y" from byte 3.
                For ic = 0 To moji.cnt
                    ' The span is cut by Shift_JIS bytes from st_no up to just before st(ic).
                    ' st_no then moves to the span start, so adjacent spans with no plain text
                    ' between them produce an empty w:t.
                    st = MidB2(txt, st_no, moji.st(ic) - st_no)
                    st_no = moji.st(ic)
                    wt_str.WriteLine("<w:r w:rsidRPr=""" & MjID_A & """>")
                    wt_str.WriteLine("<w:rPr>")
                    wt_str.WriteLine(st_zt)
                    wt_str.WriteLine("<w:color w:val=""000000"" />")
                    wt_str.WriteLine("<w:sz w:val=""" & MjID_C & """ />")
                    wt_str.WriteLine("<w:szCs w:val=""" & MjID_C & """ />")
                    wt_str.WriteLine("</w:rPr>")
                    st = Replace(st, "&", "&amp;")
                    st = Replace(st, "<", "&lt;")
                    st = Replace(st, ">", "&gt;")
                    If Left(st, 1) = " " Or Right(st, 1) = " " Then
                        st_ = "<w:t xml:space=""preserve"">" & st & "</w:t>"
                    Else
                        st_ = "<w:t>" & st & "</w:t>"
                    End If
                    wt_str.WriteLine(st_)
                    wt_str.WriteLine("</w:r>")

                    ' Cuts the raised or lowered span from st(ic) up to just before ed(ic), then
                    ' advances st_no to ed(ic), which is where the next plain run begins.
                    st = MidB2(txt, st_no, moji.ed(ic) - st_no)
                    st_no = moji.ed(ic)


                    wt_str.WriteLine("<w:r w:rsidRPr=""" & MjID_A & """>")
                    wt_str.WriteLine("<w:rPr>")
                    wt_str.WriteLine(ph)
                    wt_str.WriteLine("<w:color w:val=""000000"" />")
                    ' The same two-way US_sw choice sets both w:position and w:vertAlign, so a
                    ' run's position offset and its alignment always come from the same flag.
                    wt_str.WriteLine("<w:spacing w:val=""" & MjID_D & """ />")
                    If moji.US_sw(ic) = True Then
                        '上付き
                        wt_str.WriteLine("<w:position w:val=""-2"" />")
                    Else
                        '下付き
                        wt_str.WriteLine("<w:position w:val=""2"" />")
                    End If
                    wt_str.WriteLine("<w:sz w:val=""" & MjID_C & """ />")
                    wt_str.WriteLine("<w:szCs w:val=""" & MjID_C & """ />")
                    If moji.US_sw(ic) = True Then
                        '上付き
                        wt_str.WriteLine("<w:vertAlign w:val=""superscript"" />")
                    Else
                        '下付き
                        wt_str.WriteLine("<w:vertAlign w:val=""subscript"" />")
                    End If
                    wt_str.WriteLine("</w:rPr>")
                    st = Replace(st, "&", "&amp;")
                    st = Replace(st, "<", "&lt;")
                    st = Replace(st, ">", "&gt;")
                    If Left(st, 1) = " " Or Right(st, 1) = " " Then
                        st_ = "<w:t xml:space=""preserve"">" & st & "</w:t>"
                    Else
                        st_ = "<w:t>" & st & "</w:t>"
                    End If
                    wt_str.WriteLine(st_)
                    wt_str.WriteLine("</w:r>")

                    ' The tail from ed(ic) to the end is written only here, so when cnt is 0 in
                    ' this branch nothing but the opening is reached; cnt 0 is already handled
                    ' above by the single-run branch.
                    If ic + 1 = moji.cnt Then
                        st = MidB(txt, moji.ed(ic))
                        wt_str.WriteLine("<w:r w:rsidRPr=""" & MjID_A & """>")
                        wt_str.WriteLine("<w:rPr>")
                        wt_str.WriteLine(st_zt)
                        wt_str.WriteLine("<w:color w:val=""000000"" />")
                        wt_str.WriteLine("<w:sz w:val=""" & MjID_C & """ />")
                        wt_str.WriteLine("<w:szCs w:val=""" & MjID_C & """ />")
                        wt_str.WriteLine("</w:rPr>")
                        st = Replace(st, "&", "&amp;")
                        st = Replace(st, "<", "&lt;")
                        st = Replace(st, ">", "&gt;")
                        If Left(st, 1) = " " Or Right(st, 1) = " " Then
                            st_ = "<w:t xml:space=""preserve"">" & st & "</w:t>"
                        Else
                            st_ = "<w:t>" & st & "</w:t>"
                        End If
                        wt_str.WriteLine(st_)
                        wt_str.WriteLine("</w:r>")
                        Exit For

                    End If
                Next ic


            End If

        End If

        ' The EMF picture is anchored only in the paragraph whose b_no equals e_no and only when
        ' jj is 1. Its size is the width and height of bb and its offset is bb's left and top
        ' corner. The relationship id "emf" followed by e_cnt must match an image relationship in
        ' the package.
        If e_no = b_no And jj = 1 Then
            Dim emf_id As String
            emf_id = "emf" & Format$(e_cnt)
            xml_png(wt_str, 20, bb.Right - bb.left, bb.Bottom - bb.Top, bb.left, bb.Top, emf_id)
        End If
        ' The PNG is placed at bb's corner plus png_dt's own offset, with png_dt's width and
        ' height, and referenced by the relationship id "png" followed by p_cnt.
        If png_dt.Bno = b_no And jj = 1 Then
            Dim png_id As String
            png_id = "png" & Format$(p_cnt)
            xml_png(wt_str, p_cnt, png_dt.Width, png_dt.height, bb.left + png_dt.left, bb.Top + png_dt.Top, "png" & Format$(p_cnt))
        End If
        wt_str.WriteLine("</w:p>")

        xml_write = True


    End Function

    ''' <summary>
    ''' Writes a heading paragraph. tl 0 to 4 selects paragraph styles "1" to "5", and any other tl
    ''' writes no pStyle, giving a plain paragraph. The same repage_sw rule and EMF anchor as in
    ''' xml_write apply, except that no jj check is made.
    ''' </summary>
    Public Function xml_write2(ByVal wt_str As System.IO.StreamWriter, ByVal txt As String, ByVal tl As Integer, _
                               ByVal e_no As Integer, ByVal e_cnt As Integer, ByVal b_no As Integer, ByVal bb As RECT) As Boolean

        wt_str.WriteLine("<w:p w:rsidR=""00474B33"" w:rsidRPr=""" & MjID_A & """ w:rsidRDefault=""00474B33"" w:rsidP=""" & MjID_A & """>")
        wt_str.WriteLine("<w:pPr>")
        Select Case tl
            Case 0
                wt_str.WriteLine("<w:pStyle w:val=""1"" />")
            Case 1
                wt_str.WriteLine("<w:pStyle w:val=""2"" />")
            Case 2
                wt_str.WriteLine("<w:pStyle w:val=""3"" />")
            Case 3
                wt_str.WriteLine("<w:pStyle w:val=""4"" />")
            Case 4
                wt_str.WriteLine("<w:pStyle w:val=""5"" />")

        End Select

        If repage_sw Then
            wt_str.WriteLine("<w:pageBreakBefore />")
            repage_sw = False
        End If

        wt_str.WriteLine("<w:spacing w:line=""" & MjID_B & """ w:lineRule=""exact"" />")
        wt_str.WriteLine("<w:rPr>")
        wt_str.WriteLine("<w:sz w:val=""" & MjID_C & """ />")
        wt_str.WriteLine("<w:szCs w:val=""" & MjID_C & """ />")
        wt_str.WriteLine("</w:rPr>")
        wt_str.WriteLine("</w:pPr>")
        wt_str.WriteLine("<w:r w:rsidRPr=""" & MjID_A & """>")
        wt_str.WriteLine("<w:rPr>")
        wt_str.WriteLine("<w:sz w:val=""" & MjID_C & """ />")
        wt_str.WriteLine("<w:szCs w:val=""" & MjID_C & """ />")
        wt_str.WriteLine("</w:rPr>")
        txt = Replace(txt, "&", "&amp;")
        txt = Replace(txt, "<", "&lt;")
        txt = Replace(txt, ">", "&gt;")
        ' Heading text is always written with xml:space preserve, so leading and trailing spaces
        ' are kept without the check made in xml_write.
        wt_str.WriteLine("<w:t  xml:space=""preserve"">" & txt & "</w:t>")

        wt_str.WriteLine("</w:r>")
        If e_no = b_no Then
            Dim emf_id As String
            emf_id = "emf" & Format$(e_cnt)
            xml_png(wt_str, 20, bb.Right - bb.left, bb.Bottom - bb.Top, bb.left, bb.Top, emf_id)

        End If

        wt_str.WriteLine("</w:p>")

    End Function

    ''' <summary>
    ''' Writes a separate paragraph whose only run is a page break. This differs from repage_sw,
    ''' which adds pageBreakBefore to the next content paragraph instead of emitting its own
    ''' paragraph.
    ''' </summary>
    Public Function xml_repage(ByVal wt_str As System.IO.StreamWriter) As Boolean

        Dim ph As String

        If MOJI_STYLE = "ＭＳ ゴシック" Then
            ph = "<w:rFonts w:ascii=""ＭＳ ゴシック"" w:eastAsia=""ＭＳ ゴシック"" w:hAnsi=""ＭＳ ゴシック"" />"
        Else
            ph = "<w:rFonts w:ascii=""ＭＳ 明朝"" w:eastAsia=""ＭＳ 明朝"" w:hAnsi=""ＭＳ 明朝"" />"

        End If

        wt_str.WriteLine("<w:p w:rsidR=""00474B33"" w:rsidRPr=""" & MjID_A & """ w:rsidRDefault=""00474B33"" w:rsidP=""" & MjID_A & """>")
        wt_str.WriteLine("<w:pPr>")
        wt_str.WriteLine("<w:widowControl />")
        wt_str.WriteLine("<w:spacing w:line=""" & MjID_B & """ w:lineRule=""exact"" />")
        wt_str.WriteLine("<w:jc w:val=""left"" />")
        wt_str.WriteLine("<w:rPr>")
        wt_str.WriteLine(ph)
        wt_str.WriteLine("<w:color w:val=""000000"" />")
        wt_str.WriteLine("<w:sz w:val=""" & MjID_C & """ />")
        wt_str.WriteLine("<w:szCs w:val=""" & MjID_C & """ />")
        wt_str.WriteLine("</w:rPr>")
        wt_str.WriteLine("</w:pPr>")
        wt_str.WriteLine("<w:r>")
        wt_str.WriteLine("<w:rPr>")
        wt_str.WriteLine(ph)
        wt_str.WriteLine("<w:color w:val=""000000"" />")
        wt_str.WriteLine("<w:sz w:val=""" & MjID_C & """ />")
        wt_str.WriteLine("<w:szCs w:val=""" & MjID_C & """ />")
        wt_str.WriteLine("</w:rPr>")
        ' w:br of type page forces content after this run onto a new page.
        wt_str.WriteLine("<w:br w:type=""page"" />")
        wt_str.WriteLine("</w:r>")
        wt_str.WriteLine("</w:p>")

        xml_repage = True

    End Function

    ''' <summary>
    ''' Opens w:tbl and writes its properties and grid, leaving the table open for rows. txt holds
    ''' col comma-separated column widths, and each computed grid width is also stored in
    ''' cell_width(0..col-1), which xml_matrix_data later uses for spans. cell_width must have at
    ''' least col elements.
    ''' </summary>
    Public Function xml_matrix_top(ByVal wt_str As System.IO.StreamWriter, ByVal col As Integer, ByVal txt As String, _
                                   ByVal moji_size As Single, ByRef cell_width() As Integer, ByVal ix As Long) As Boolean
        Dim st As String
        Dim ic As Integer
        Dim w As Double

        wt_str.WriteLine("<w:tbl>")
        wt_str.WriteLine("<w:tblPr>")
        wt_str.WriteLine("<w:tblW w:w=""0"" w:type=""dxa"" />")
        '次行は表組みの左の空きスペース
        st = "<w:tblInd w:w=""" & Format$(Int(ix * 2.83 / moji_size + 0.5) * moji_size * 2) & """ w:type=""dxa"" />"
        ' The indent is rounded to a whole multiple of moji_size*2. With ix 50 and moji_size 10.5:
        ' 50*2.83/10.5 + 0.5 = 13.98, Int gives 13, and 13*21 = 273.
        wt_str.WriteLine(st)
        wt_str.WriteLine("<w:tblLayout w:type=""fixed"" />")
        wt_str.WriteLine("<w:tblCellMar>")
        wt_str.WriteLine("<w:left w:w=""99"" w:type=""dxa"" />")
        wt_str.WriteLine("<w:right w:w=""99"" w:type=""dxa"" />")
        wt_str.WriteLine("</w:tblCellMar>")
        wt_str.WriteLine("<w:tblLook w:val=""0000"" />")
        wt_str.WriteLine("</w:tblPr>")
        wt_str.WriteLine("<w:tblGrid>")
        ' Fields are consumed from txt in order, so a txt with fewer than col fields makes the
        ' later columns repeat its last field.
        For ic = 1 To col
            w = Val(str_read(txt))
            ' Missing, zero or non-numeric widths fall back to 50 before scaling.
            If w < 0.1 Then
                w = 50
            End If
            st = "<w:gridCol w:w=""" & Trim(Str(Int(w * 2.83 / moji_size + 0.5) * moji_size * 2)) & """ />"
            wt_str.WriteLine(st)
            ' Uses the same rounding as gridCol, so the values stored here equal the gridCol
            ' widths; xml_matrix_data compares its own cell widths against them.
            cell_width(ic - 1) = Int(w * 2.83 / moji_size + 0.5) * moji_size * 2
        Next ic
        wt_str.WriteLine("</w:tblGrid>")

        xml_matrix_top = True

    End Function

    ''' <summary>
    ''' Opens w:tr with an exact height and leaves it open for cells; xml_matrix_row_end closes it.
    ''' </summary>
    Public Function xml_matrix_row(ByVal wt_str As System.IO.StreamWriter, ByVal hh As Single) As Boolean
        Dim trh As Integer
        Dim st As String

        ' Reduces to hh*2*MatRowHeightRate, so hh 5 with a rate of 10 gives 100. Assigning to the
        ' Integer trh rounds the result.
        trh = hh * 10 * 2.0 * (MatRowHeightRate * 0.1)


        wt_str.WriteLine("<w:tr w:rsidR=""00474B33"" w:rsidRPr=""" & MjID_A & """ w:rsidTr=""00977027"">")
        wt_str.WriteLine("<w:trPr>")
        st = "<w:trHeight w:hRule=""exact"" w:val=""" & Format$(trh) & """ />"
        wt_str.WriteLine(st)
        wt_str.WriteLine("</w:trPr>")

        xml_matrix_row = True

    End Function

    ''' <summary>
    ''' Closes the row opened by xml_matrix_row and must follow the row's xml_matrix_data calls.
    ''' </summary>
    Public Function xml_matrix_row_end(ByVal wt_str As System.IO.StreamWriter) As Boolean

        wt_str.WriteLine("</w:tr>")
        xml_matrix_row_end = True

    End Function

    ''' <summary>
    ''' Closes the table opened by xml_matrix_top, after the last row_end.
    ''' </summary>
    Public Function xml_matrix_end(ByVal wt_str As System.IO.StreamWriter) As Boolean

        wt_str.WriteLine("</w:tbl>")
        xml_matrix_end = True

    End Function

    ''' <summary>
    ''' Writes one table cell from a record of comma-separated fields: the first is skipped, the
    ''' third is the starting grid column index, the fourth is a border flag string, the fifth is
    ''' the alignment code, the sixth is the cell width, and the rest is the cell text. cell_width
    ''' and max come from xml_matrix_top and give the grid column widths and their count.
    ''' </summary>
    Public Function xml_matrix_data(ByVal wt_str As System.IO.StreamWriter, ByVal txt As String, ByVal moji_size As Single, ByVal cell_width() As Integer, ByVal max As Integer) As Boolean
        Dim d1 As String
        Dim d2 As String
        Dim al As Integer
        Dim v As Double
        Dim st As String
        Dim ic As Integer
        Dim iz As Integer
        Dim wz As Integer
        Dim am As Integer
        Dim sp As Integer
        Dim k As Integer
        Dim st_mj As String
        Dim st_zt As String

        If MOJI_STYLE = "ＭＳ ゴシック" Then
            st_mj = "<w:rFonts w:ascii=""ＭＳ ゴシック"" w:eastAsia=""ＭＳ ゴシック"" w:hAnsi=""ＭＳ ゴシック"" />"
            st_zt = "<w:rFonts w:ascii=""ＭＳ ゴシック"" w:eastAsia=""ＭＳ ゴシック"" w:hAnsi=""ＭＳ ゴシック"" w:hint=""eastAsia"" />"
        Else
            st_mj = "<w:rFonts w:ascii=""ＭＳ 明朝"" w:eastAsia=""ＭＳ 明朝"" w:hAnsi=""ＭＳ 明朝"" />"
            st_zt = "<w:rFonts w:ascii=""ＭＳ 明朝"" w:eastAsia=""ＭＳ 明朝"" w:hAnsi=""ＭＳ 明朝"" w:hint=""eastAsia"" />"
        End If

        ' The second field is read into ic, which the $-markup loop below reuses as a character
        ' position. iz must be a valid index into cell_width.
        d1 = str_read(txt)
        ic = str_read(txt)
        iz = str_read(txt)
        d2 = str_read(txt)
        al = Val(str_read(txt))
        v = Val(str_read(txt))
        ' Drops the first and last characters of the remaining text field before it is tested and
        ' written.
        txt = Right(txt, Len(txt) - 1)
        txt = Left(txt, Len(txt) - 1)
        ' A text of "@" makes the function return without writing w:tc, so no cell is emitted for
        ' that record.
        If txt = "@" Then
            Exit Function
        End If

        If v < 0.1 Then
            v = 50
        End If
        wt_str.WriteLine("<w:tc>")
        wt_str.WriteLine("<w:tcPr>")
        ' tcW uses the same rounding-to-nearest as the grid columns.
        st = "<w:tcW w:w=""" & Trim(Str(Int(v * 2.83 / moji_size + 0.5) * moji_size * 2)) & """ w:type=""dxa"" />"
        wt_str.WriteLine(st)
        ' wz rounds up (+0.99) instead of to nearest, so a cell only slightly wider than its grid
        ' column is still seen as wider and becomes a span.
        wz = Int(v * 2.83 / moji_size + 0.99) * moji_size * 2
        ' A cell wider than its starting column spans the following columns until their summed
        ' widths reach wz within 0.1. With widths 210, 210, 210, iz 0 and wz 420, the sum reaches
        ' 420 at the second column, giving gridSpan 2. If no exact match occurs, the span runs to
        ' column max-1.
        If cell_width(iz) < wz Then
            am = 0
            sp = 0
            For k = iz To max - 1
                sp = sp + 1
                am = am + cell_width(k)
                If Math.Abs(am - wz) < 0.1 Then
                    Exit For
                End If
            Next k
            st = "<w:gridSpan w:val=""" & Format$(sp) & """ />"
            wt_str.WriteLine(st)
        End If
        wt_str.WriteLine("<w:tcBorders>")
        ' Each character of d2 switches one border, and any character other than "0" turns it on:
        ' character 6 is top, 3 is left, 4 is bottom, 5 is right, 1 is the top-left to
        ' bottom-right diagonal, and 2 is the other diagonal.
        If Mid(d2, 6, 1) <> "0" Then
            wt_str.WriteLine("<w:top w:val=""single"" w:sz=""4"" w:space=""0"" w:color=""auto"" />")
        End If
        If Mid(d2, 3, 1) <> "0" Then
            wt_str.WriteLine("<w:left w:val=""single"" w:sz=""4"" w:space=""0"" w:color=""auto"" />")
        End If
        If Mid(d2, 4, 1) <> "0" Then
            wt_str.WriteLine("<w:bottom w:val=""single"" w:sz=""4"" w:space=""0"" w:color=""auto"" />")
        End If
        If Mid(d2, 5, 1) <> "0" Then
            wt_str.WriteLine("<w:right w:val=""single"" w:sz=""4"" w:space=""0"" w:color=""auto"" />")
        End If
        If Mid(d2, 1, 1) <> "0" Then
            wt_str.WriteLine("<w:tl2br w:val=""single"" w:sz=""4"" w:space=""0"" w:color=""auto"" />")
        End If
        If Mid(d2, 2, 1) <> "0" Then
            wt_str.WriteLine("<w:tr2bl w:val=""single"" w:sz=""4"" w:space=""0"" w:color=""auto"" />")
        End If

        wt_str.WriteLine("</w:tcBorders>")
        wt_str.WriteLine("<w:shd w:val=""clear"" w:color=""auto"" w:fill=""auto"" />")
        wt_str.WriteLine("<w:tcMar>")
        wt_str.WriteLine("<w:left w:w=""0"" w:type=""dxa"" />")
        wt_str.WriteLine("<w:right w:w=""0"" w:type=""dxa"" />")
        wt_str.WriteLine("</w:tcMar>")
        wt_str.WriteLine("<w:vAlign w:val=""center"" />")
        wt_str.WriteLine("</w:tcPr>")
        wt_str.WriteLine("<w:p w:rsidR=""00474B33"" w:rsidRPr=""" & MjID_A & """ w:rsidRDefault=""00474B33"" w:rsidP=""00977027"">")
        wt_str.WriteLine("<w:pPr>")
        wt_str.WriteLine("<w:wordWrap w:val=""0"" />")
        wt_str.WriteLine("<w:autoSpaceDE w:val=""0"" />")
        wt_str.WriteLine("<w:autoSpaceDN w:val=""0"" />")
        wt_str.WriteLine("<w:spacing w:line=""" & MjID_B & """ w:lineRule=""exact"" />")
        ' al 4 centres, al 7 right-aligns and trims leading spaces, and al 1 left-aligns and trims
        ' trailing spaces. Other codes write no w:jc and keep the text as is.
        If al = 4 Then
            wt_str.WriteLine("<w:jc w:val=""center"" />")
        End If
        If al = 7 Then
            wt_str.WriteLine("<w:jc w:val=""right"" />")
            txt = LTrim(txt)
        End If
        If al = 1 Then
            wt_str.WriteLine("<w:jc w:val=""left"" />")
            txt = RTrim(txt)
        End If
        wt_str.WriteLine("<w:rPr>")
        wt_str.WriteLine(st_mj)
        wt_str.WriteLine("<w:color w:val=""000000"" />")
        wt_str.WriteLine("<w:sz w:val=""" & MjID_C & """ />")
        wt_str.WriteLine("<w:szCs w:val=""" & MjID_C & """ />")
        wt_str.WriteLine("</w:rPr>")
        wt_str.WriteLine("</w:pPr>")
        If Len(txt) > 0 Then

            ' The $ markup path is taken only when "$Z" appears; CompareMethod.Text makes this
            ' test and the later $ searches case-insensitive. Centred text is written without
            ' xml:space preserve, so its edge spaces are not kept.
            If InStr(txt, "$Z", CompareMethod.Text) = 0 Then
                wt_str.WriteLine("<w:r w:rsidRPr=""" & MjID_A & """>")
                wt_str.WriteLine("<w:rPr>")
                wt_str.WriteLine(st_zt)
                wt_str.WriteLine("<w:color w:val=""000000"" />")
                wt_str.WriteLine("<w:sz w:val=""" & MjID_C & """ />")
                wt_str.WriteLine("<w:szCs w:val=""" & MjID_C & """ />")
                wt_str.WriteLine("</w:rPr>")
                txt = Replace(txt, "&", "&amp;")
                txt = Replace(txt, "<", "&lt;")
                txt = Replace(txt, ">", "&gt;")
                If al = 4 Then
                    st = "<w:t>" & txt & "</w:t>"
                Else
                    st = "<w:t xml:space=""preserve"">" & txt & "</w:t>"
                End If
                wt_str.WriteLine(st)
                wt_str.WriteLine("</w:r>")
            Else

                ' Text has the form plain, then $, a type letter, the raised or lowered text, $
                ' and one more character, repeated. For "m$U2$Zs" the runs are "m" (plain), "2"
                ' (superscript), and "s" (plain).
                Do
                    ic = InStr(txt, "$", CompareMethod.Text)
                    If ic = 0 Then
                        d1 = txt
                    Else
                        d1 = Left(txt, ic - 1)
                    End If
                    ' When $ is the first character there is no plain text before it, so the plain
                    ' run is skipped.
                    If ic <> 1 Then
                        wt_str.WriteLine("<w:r w:rsidRPr=""" & MjID_A & """>")
                        wt_str.WriteLine("<w:rPr>")
                        wt_str.WriteLine(st_zt)
                        wt_str.WriteLine("<w:color w:val=""000000"" />")
                        wt_str.WriteLine("<w:sz w:val=""" & MjID_C & """ />")
                        wt_str.WriteLine("<w:szCs w:val=""" & MjID_C & """ />")
                        wt_str.WriteLine("</w:rPr>")
                        d1 = Replace(d1, "&", "&amp;")
                        d1 = Replace(d1, "<", "&lt;")
                        d1 = Replace(d1, ">", "&gt;")
                        If al = 4 Then
                            st = "<w:t>" & d1 & "</w:t>"
                        Else
                            st = "<w:t xml:space=""preserve"">" & d1 & "</w:t>"
                        End If
                        wt_str.WriteLine(st)
                        wt_str.WriteLine("</w:r>")

                    End If
                    If ic = 0 Then
                        Exit Do
                    End If
                    ' Drops everything up to and including the $, leaving the type letter at the
                    ' front.
                    txt = Mid(txt, ic + 1, Len(txt))

                    wt_str.WriteLine("<w:r w:rsidRPr=""" & MjID_A & """>")
                    wt_str.WriteLine("<w:rPr>")
                    wt_str.WriteLine(st_mj)
                    wt_str.WriteLine("<w:color w:val=""000000"" />")
                    wt_str.WriteLine("<w:spacing w:val=""" & MjID_D & """ />")

                    d2 = Left(txt, 1)
                    txt = Mid(txt, 2, Len(txt) - 1)
                    ' Only "U" gives superscript. Any other letter after $ gives subscript with
                    ' the opposite position offset.
                    If d2 = "U" Then
                        wt_str.WriteLine("<w:position w:val=""-2"" />")
                        wt_str.WriteLine("<w:sz w:val=""" & MjID_C & """ />")
                        wt_str.WriteLine("<w:szCs w:val=""" & MjID_C & """ />")
                        wt_str.WriteLine("<w:vertAlign w:val=""superscript"" />")
                    Else
                        wt_str.WriteLine("<w:position w:val=""2"" />")
                        wt_str.WriteLine("<w:sz w:val=""" & MjID_C & """ />")
                        wt_str.WriteLine("<w:szCs w:val=""" & MjID_C & """ />")
                        wt_str.WriteLine("<w:vertAlign w:val=""subscript"" />")
                    End If
                    wt_str.WriteLine("</w:rPr>")
                    ic = InStr(txt, "$", CompareMethod.Text)
                    d1 = Left(txt, ic - 1)
                    d1 = Replace(d1, "&", "&amp;")
                    d1 = Replace(d1, "<", "&lt;")
                    d1 = Replace(d1, ">", "&gt;")
                    If al = 4 Then
                        st = "<w:t>" & d1 & "</w:t>"
                    Else
                        st = "<w:t xml:space=""preserve"">" & d1 & "</w:t>"
                    End If
                    wt_str.WriteLine(st)
                    wt_str.WriteLine("</w:r>")

                    ' Skips the span text, its closing $ and the one character after it; in "2$Zs"
                    ' that leaves "s" for the next pass.
                    txt = Mid(txt, Len(d1) + 3, Len(txt) - 3)
                Loop

            End If
        End If

        wt_str.WriteLine("</w:p>")
        wt_str.WriteLine("</w:tc>")

    End Function

    ''' <summary>
    ''' Writes a w:r containing an anchored DrawingML picture that refers to relationship ID. xx and
    ''' yy give the extent and ox and oy the offset, each multiplied by 3600 to get the EMU values
    ''' written out.
    ''' </summary>
    Public Function xml_png(ByVal wt_str As System.IO.StreamWriter, ByVal no As Integer, ByVal xx As Double, ByVal yy As Double, _
                            ByVal ox As Double, ByVal oy As Double, ByVal ID As String) As Boolean
        Dim int_x As Integer
        Dim int_y As Integer
        Dim st As String


        wt_str.WriteLine("<w:r>")
        wt_str.WriteLine("<w:rPr>")
        wt_str.WriteLine("<w:noProof />")
        wt_str.WriteLine("</w:rPr>")
        wt_str.WriteLine("<w:drawing>")
        ' behindDoc 1 with wrapNone places the picture behind the text without moving it, so
        ' paragraphs flow as if the picture were absent.
        wt_str.WriteLine("<wp:anchor distT=""0"" distB=""0"" distL=""114300"" distR=""114300"" simplePos=""0"" relativeHeight=""251660000"" behindDoc=""1"" locked=""0"" layoutInCell=""1"" allowOverlap=""1"">")
        wt_str.WriteLine("<wp:simplePos x=""0"" y=""0""/>")
        wt_str.WriteLine("<wp:positionH relativeFrom=""page"">")
        ' Horizontal offset is measured from the page edge, so ox 100 becomes posOffset 360000.
        ox = ox * 3600
        st = "<wp:posOffset>" & Format$(ox) & "</wp:posOffset>"
        wt_str.WriteLine(st)
        wt_str.WriteLine("</wp:positionH>")

        ' Vertical offset is measured from the anchoring paragraph and truncated to a whole EMU,
        ' so the picture moves with the paragraph it is written into.
        wt_str.WriteLine("<wp:positionV relativeFrom=""paragraph"">")
        oy = oy * 3600
        st = "<wp:posOffset>" & Format$(Int(oy)) & "</wp:posOffset>"
        wt_str.WriteLine(st)
        wt_str.WriteLine("</wp:positionV>")
        int_x = xx * 3600
        int_y = yy * 3600

        st = "<wp:extent cx=""" & Format$(int_x) & """ cy=""" & Format$(int_y) & """/>"
        wt_str.WriteLine(st)
        wt_str.WriteLine("<wp:wrapNone/>")
        wt_str.WriteLine("<wp:docPr id=""1"" name=""図１""/>")
        wt_str.WriteLine("<a:graphic xmlns:a=""http://schemas.openxmlformats.org/drawingml/2006/main"">")
        wt_str.WriteLine("<a:graphicData uri=""http://schemas.openxmlformats.org/drawingml/2006/picture"">")
        wt_str.WriteLine("<pic:pic xmlns:pic=""http://schemas.openxmlformats.org/drawingml/2006/picture"">")
        wt_str.WriteLine("<pic:nvPicPr>")
        wt_str.WriteLine("<pic:cNvPr id=""0"" name=""""/>")
        wt_str.WriteLine("<pic:cNvPicPr/>")
        wt_str.WriteLine("</pic:nvPicPr>")
        wt_str.WriteLine("<pic:blipFill>")
        ' ID is written unchanged as r:embed, so it must equal a relationship id defined for the
        ' document part.
        st = "<a:blip r:embed=""" & ID & """/>"
        wt_str.WriteLine(st)
        wt_str.WriteLine("<a:stretch>")
        wt_str.WriteLine("<a:fillRect/>")
        wt_str.WriteLine("</a:stretch>")
        wt_str.WriteLine("</pic:blipFill>")
        wt_str.WriteLine("<pic:spPr>")
        wt_str.WriteLine("<a:xfrm>")
        wt_str.WriteLine("<a:off x=""0"" y=""0"" />")
        st = "<a:ext cx=""" & Format$(int_x) & """ cy=""" & Format$(int_y) & """/>"
        wt_str.WriteLine(st)
        wt_str.WriteLine("</a:xfrm>")
        wt_str.WriteLine("<a:prstGeom prst=""rect"">")
        wt_str.WriteLine("<a:avLst/>")
        wt_str.WriteLine("</a:prstGeom>")
        wt_str.WriteLine("</pic:spPr>")
        wt_str.WriteLine("</pic:pic>")
        wt_str.WriteLine("</a:graphicData>")
        wt_str.WriteLine("</a:graphic>")
        wt_str.WriteLine("</wp:anchor>")
        wt_str.WriteLine("</w:drawing>")
        wt_str.WriteLine("</w:r>")

    End Function
#End Region

#Region "メタファイル"

    ''' <summary>
    ''' Draws a straight segment from (sx,sy) to (ex,ey) on Mhdc. The cached pen is replaced only
    ''' when ls, lw or the colour differ from Line_S to Line_B, so runs of lines with the same style
    ''' reuse one pen.
    ''' </summary>
    Public Sub Line_Wmf(ByVal sx As Single, ByVal sy As Single, ByVal ex As Single, ByVal ey As Single, _
                        ByVal ls As Integer, ByVal lw As Integer, ByVal cb As Integer, ByVal cg As Integer, ByVal cr As Integer)
        Dim Result1 As Integer
        Dim wk As POINTAPI ' 選択された座標

        '色が変わったか
        If ls <> Line_S Or lw <> Line_W Or cr <> Line_R Or cg <> Line_G Or cb <> Line_B Then

            ' OldPen is selected back before NewPen is deleted, because GDI must not delete a pen
            ' that is still selected into a device context.
            Result1 = SelectObject(Mhdc, OldPen) '再び、すでに選択されていたペン
            Result1 = DeleteObject(NewPen) 'ペンの削除
            ' Only solid pens get the width lw*10. The styled pens are created with width 0, since
            ' GDI draws dash and dot patterns only for thin pens.
            Select Case ls
                Case 0 '実線
                    ' RGB takes red, green and blue, so the arguments are reordered from the
                    ' parameter list, which passes cb before cg and cr.
                    NewPen = CreatePen(PS_SOLID, lw * 10, RGB(cr, cg, cb))
                Case 1 '点線
                    NewPen = CreatePen(PS_DOT, 0, RGB(cr, cg, cb))
                Case 2 '破線
                    NewPen = CreatePen(PS_DASH, 0, RGB(cr, cg, cb))

                Case 3 '鎖線
                    NewPen = CreatePen(PS_DASHDOT, 0, RGB(cr, cg, cb))

                Case 4 '鎖線
                    NewPen = CreatePen(PS_DASHDOTDOT, 0, RGB(cr, cg, cb))
                Case 5 '線なし
                    NewPen = CreatePen(PS_NULL, 0, RGB(cr, cg, cb))

                Case Else '実線
                    NewPen = CreatePen(PS_SOLID, lw * 10, RGB(cr, cg, cb))
            End Select


            OldPen = SelectObject(Mhdc, NewPen) '新しいペンが選択されました。

            Line_S = ls '現在のライン種類
            Line_W = lw '現在の線幅
            Line_R = cr '現在のラインの色
            Line_G = cg '現在のラインの色
            Line_B = cb '現在のラインの色
        End If

        ' Coordinates are truncated toward negative infinity by Int before reaching GDI, so 10.9
        ' draws at 10 and -0.5 at -1.
        Result1 = MoveToEx(Mhdc, Int(sx), Int(sy), wk) 'ペンの移動

        Result1 = LineTo(Mhdc, Int(ex), Int(ey))

    End Sub

    ''' <summary>
    ''' Rotates (mx,my) about (zx,zy) by the angle whose cosine is cs and sine is sn, scales by scl,
    ''' and moves the result so the pivot lands on (kx,ky), writing it to ax and ay. For m (10,0), z
    ''' (0,0), cs 0, sn 1, scl 1 and k (5,5), it gives (5,15). The return value is 0.
    ''' </summary>
    Public Function funCal_cvt(ByRef mx As Double, ByRef my As Double, _
ByRef zx As Double, ByRef zy As Double, _
ByRef cs As Double, ByRef sn As Double, _
ByRef scl As Double, _
ByRef kx As Double, ByRef ky As Double, _
ByRef ax As Double, ByRef ay As Double) As Short
        Dim dx, dy As Double
        Dim vx, vy As Double

        dx = (mx - zx)
        dy = (my - zy)

        vx = dx * cs - dy * sn
        vy = dx * sn + dy * cs

        ax = kx + (vx * scl)
        ay = ky + (vy * scl)

        funCal_cvt = 0

    End Function

    ''' <summary>
    ''' Draws txt on Mhdc one character at a time along a baseline through (cx,cy) rotated by rt
    ''' degrees. $U and $S mark the next character as half-size raised or lowered, and $Z consumes
    ''' the next character without drawing it. pt is the advance per two Shift_JIS bytes.
    ''' </summary>
    Public Sub Txt_Rt90_Wmf(ByVal txt As String, ByVal cx As Double, ByVal cy As Double, ByVal sz As Integer, _
                            ByVal pt As Integer, ByVal rt As Double)
        Dim i As Integer
        Dim moji As String
        Dim ln As Integer
        Dim wz As Integer
        Dim dx, dy As Double
        Dim fname As String
        Dim hFont As Long
        Dim OP_Font As Long
        Dim Result1 As Integer
        Dim zk_sw As Integer

        fname = MOJI_STYLE
        ' Escapement is in tenths of a degree, so rt 90 gives -900 and the text runs at the
        ' negated angle. Background mode 1 (transparent) keeps each glyph from painting a box over
        ' earlier output.
        hFont = CreateFont(sz, 0, Int(-rt * 10), 0, 400, 0, 0, 0, 128, 2, 1, 0, 1, fname)
        OP_Font = SelectObject(Mhdc, hFont)
        Result1 = SetBkMode(Mhdc, 1)
        Dim rad As Single
        ' 円周率を求める
        rad = 4 * Math.Atan(1)

        Dim txt_len As Integer

        txt_len = Len(txt)
        wz = 0
        dx = cx
        dy = cy
        zk_sw = 0
        ' The loop runs for the original length even though markers shorten txt, so after the
        ' markers are consumed the remaining passes read an empty string with byte length 0, which
        ' neither moves nor draws anything.
        For i = 1 To txt_len
            moji = Left(txt, 1)
            If moji = "$" And "U" = Mid(txt, 2, 1) Then
                moji = Mid(txt, 3, 1)
                txt = Mid(txt, 3)
                zk_sw = 1
            ElseIf moji = "$" And "S" = Mid(txt, 2, 1) Then
                moji = Mid(txt, 3, 1)
                txt = Mid(txt, 3)
                zk_sw = 2
            ElseIf moji = "$" And "Z" = Mid(txt, 2, 1) Then
                moji = Mid(txt, 3, 1)
                txt = Mid(txt, 3)
                zk_sw = 3
            End If
            ' The advance is counted in Shift_JIS bytes, so a full-width character moves twice as
            ' far as an ASCII one. A $Z character still adds its bytes to wz, so the next
            ' character is placed after the gap it would have filled.
            ln = LenBB(moji)
            wz = wz + ln
            txt = Mid(txt, 2)
            ' $Z characters skip both drawing and the position update, so dx and dy stay where
            ' they were until a later drawn character recomputes them from wz.
            If zk_sw <> 3 Then
                Select Case zk_sw
                    Case 1
                        Result1 = SelectObject(Mhdc, OP_Font)
                        Result1 = DeleteObject(hFont)
                        fname = MOJI_STYLE

                        hFont = CreateFont(Int(sz * 0.5), 0, CInt(-rt * 10), 0, 400, 0, 0, 0, 128, 2, 1, 0, 1, fname)
                        OP_Font = SelectObject(Mhdc, hFont)
                        Result1 = SetBkMode(Mhdc, 1)

                        ' Each glyph is placed sz units perpendicular to the rotated baseline. At
                        ' rt 0 that is (dx, dy + sz).
                        Result1 = TextOut(Mhdc, (dx - Math.Sin(rt * rad / 180) * sz), (dy + Math.Cos(rt * rad / 180) * sz), moji, ln)
                    Case 2
                        Result1 = SelectObject(Mhdc, OP_Font)
                        Result1 = DeleteObject(hFont)
                        fname = MOJI_STYLE

                        hFont = CreateFont(Int(sz * 0.5), 0, CInt(-rt * 10), 0, 400, 0, 0, 0, 128, 2, 1, 0, 1, fname)
                        OP_Font = SelectObject(Mhdc, hFont)
                        Result1 = SetBkMode(Mhdc, 1)

                        ' Lowered characters are drawn half-size and moved back by sz*0.5 along y
                        ' relative to the normal offset.
                        Result1 = TextOut(Mhdc, (dx - Math.Sin(rt * rad / 180) * sz), (dy + Math.Cos(rt * rad / 180) * sz - sz * 0.5), moji, ln)

                    Case Else
                        Result1 = TextOut(Mhdc, (dx - Math.Sin(rt * rad / 180) * sz), (dy + Math.Cos(rt * rad / 180) * sz), moji, ln)
                End Select
                ' After a half-size character the full-size font is recreated, so the next
                ' character is drawn at normal size.
                If zk_sw = 1 Or zk_sw = 2 Then
                    Result1 = SelectObject(Mhdc, OP_Font)
                    Result1 = DeleteObject(hFont)
                    hFont = CreateFont(sz, 0, Int(-rt * 10), 0, 400, 0, 0, 0, 128, 2, 1, 0, 1, fname)
                    OP_Font = SelectObject(Mhdc, hFont)
                End If
                Dim dd As Double
                Dim dd_x As Double

                ' The next position is half of wz*pt along the unrotated baseline, rotated about
                ' (cx,cy) by rt. With pt 20, after "a" wz is 1 and the offset is 10, and after a
                ' further "あ" wz is 3 and the offset is 30.
                dd = (wz * pt) * 0.5
                dd_x = cx + dd
                funCal_cvt(dd_x, cy, cx, cy, Math.Cos(rt * rad / 180), Math.Sin(rt * rad / 180), 1, cx, cy, dx, dy)
            End If

            zk_sw = 0
        Next i
        Result1 = SelectObject(Mhdc, OP_Font)
        Result1 = DeleteObject(hFont)
    End Sub

    ''' <summary>
    ''' Draws an elliptical arc inside the box (sx,sy)-(ex,ey), from angle ags to angle age in
    ''' degrees. The angles are measured counter-clockwise from the positive x axis, with y pointing
    ''' down. The pen is always black.
    ''' </summary>
    Public Sub Arc_Wmf(ByVal sx As Double, ByVal sy As Double, ByVal ex As Double, ByVal ey As Double, _
ByVal ags As Double, ByVal age As Double, ByVal ls As Integer, ByVal lw As Integer)
        Dim Result1 As Integer

        '線種か線幅か色が変わったか
        If ls <> Line_S Or lw <> Line_W Or Line_R <> 0 Or Line_G <> 0 Or Line_B <> 0 Then


            ' The pen is rebuilt when the style or width changes or when the cached colour is not
            ' black. The cache is set to black afterwards, so a later coloured Line_Wmf call makes
            ' its own pen again.
            Result1 = SelectObject(Mhdc, OldPen) '再び、すでに選択されていたペン
            Result1 = DeleteObject(NewPen) 'ペンの削除
            ' Here style code 1 gives PS_DASH and 2 gives PS_DOT, which differs from the mapping
            ' in Line_Wmf.
            Select Case ls
                Case 0 '実線
                    NewPen = CreatePen(PS_SOLID, lw * 10, RGB(0, 0, 0))
                Case 1 '破線
                    NewPen = CreatePen(PS_DASH, 0, RGB(0, 0, 0))
                Case 2 '点線
                    NewPen = CreatePen(PS_DOT, 0, RGB(0, 0, 0))

                Case 3 '鎖線
                    NewPen = CreatePen(PS_DASHDOT, 0, RGB(0, 0, 0))

                Case 4 '鎖線
                    NewPen = CreatePen(PS_DASHDOTDOT, 0, RGB(0, 0, 0))
                Case 5 '線なし
                    NewPen = CreatePen(PS_NULL, 0, RGB(0, 0, 0))

                Case Else '実線
                    NewPen = CreatePen(PS_SOLID, lw * 10, RGB(0, 0, 0))
            End Select


            OldPen = SelectObject(Mhdc, NewPen) '新しいペンが選択されました。

            Line_S = ls '現在のライン種類
            Line_W = lw '現在の線幅
            Line_R = 0 '現在のラインの色
            Line_G = 0 '現在のラインの色
            Line_B = 0 '現在のラインの色

        End If
        Dim bx, by, cx, cy As Double
        Dim ab, ao As Double
        Dim cube As Double

        ' cube holds pi (4*atan 1), which converts the degree angles to radians.
        cube = (4 * Math.Atan(1))
        ao = (sx + ex) * 0.5
        ab = (sy + ey) * 0.5

        ' Start and end points lie on the ellipse with the box's half-extents as radii, and the
        ' sine is negated because y grows downward. For the box (0,0)-(100,100), ags 0 gives
        ' (100,50) and age 90 gives (50,0).
        cx = ao + (ex - ao) * Math.Cos(ags / 180 * cube)
        cy = ab + (ey - ab) * Math.Sin(ags / 180 * cube) * -1
        bx = ao + (ex - ao) * Math.Cos(age / 180 * cube)
        by = ab + (ey - ab) * Math.Sin(age / 180 * cube) * -1

        ' GDI's Arc uses only the radials through these two points, drawing between them in the
        ' device context's current arc direction, so the points do not need to lie exactly on the
        ' curve.
        Result1 = Arc(Mhdc, CInt(sx), CInt(sy), CInt(ex), CInt(ey), CInt(cx), CInt(cy), CInt(bx), CInt(by))

    End Sub

#End Region

    ''' <summary>
    ''' Returns True only if an error is raised between On Error and Exit Function; otherwise the
    ''' False set on the first line is returned.
    ''' </summary>
    Public Function IsDebug() As Boolean
        On Error GoTo Err1
        '通常実行(デバック時ではない)ならば、ジャンプせず Falseを戻します。
        IsDebug = False
        Exit Function
Err1:
        'エラー発生時はこちらへジャンプし、Trueを戻します。
        IsDebug = True
    End Function

End Module
