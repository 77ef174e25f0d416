Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Work folders laid out as the program's own folder, and the message boxes the program opens
''' closed as they appear. The tests share the program's globals and current folder, so they run
''' one at a time.
''' </summary>
Module Work
    ''' <summary>
    ''' Makes a temp folder with Point_Xlsx, META_FILE, Excel_Xlsx and the named files of data/,
    ''' and makes it Path_Exe and the current folder, as Startup.Main does.
    ''' </summary>
    Function NewFolder(ParamArray files() As String) As String
        Dim here = AppDomain.CurrentDomain.BaseDirectory
        Dim dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir & "/Point_Xlsx")
        Directory.CreateDirectory(dir & "/META_FILE")
        Directory.CreateDirectory(dir & "/Excel_Xlsx")
        For Each f In Directory.GetFiles(Path.Combine(here, "Point_Xlsx"))
            File.Copy(f, dir & "/Point_Xlsx/" & Path.GetFileName(f))
        Next
        For Each f In files
            File.Copy(Path.Combine(here, "data", f), dir & "/" & f)
        Next
        Path_Exe = dir
        ChDir(dir)
        Return dir
    End Function

    Sub DeleteFolder(dir As String)
        ChDir(AppDomain.CurrentDomain.BaseDirectory)
        Directory.Delete(dir, True)
    End Sub

    ''' <summary>The settings Startup.Main reads from the registry, at the given font size.</summary>
    Sub SetSettings(dir As String, fontSize As Integer)
        intFontSz = fontSize : intTFontSz = 140 : MOJI_STYLE = "ＭＳ 明朝"
        MarginLeft = 200 : MarginTop = 150 : MarginRight = 200 : MarginBottom = 150
        nPageSheet = 2 : MatRowHeightRate = 10 : ColWidthSw = 0 : LineWidthSW = 0
        Page_RECT.left = MarginLeft : Page_RECT.Top = MarginTop
        Page_RECT.Right = MarginRight : Page_RECT.Bottom = MarginBottom
        XlsOpenS = dir & "/Excel_Xlsx/excel_xlsx.xlsx"
        ' A fresh progress form, as at the program's start: each run closes and disposes it.
        GetType(Form1).Assembly.GetType("Word_cnv.Module2").GetField("frm1", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, New Form1)
    End Sub

    ''' <summary>
    ''' Runs act while a timer closes every message box that opens (and, with cancel, clicks the
    ''' progress form's cancel button); returns the texts of the boxes.
    ''' </summary>
    Function Boxes(act As Action, Optional cancel As Boolean = False) As List(Of String)
        Dim texts As New List(Of String)
        Using t As New Timer With {.Interval = 50}
            AddHandler t.Tick,
                Sub()
                    For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Visible).ToArray()
                        If TypeOf f Is Form1 Then
                            If cancel Then CType(f, Form1).Button1.PerformClick()
                        Else
                            Dim text = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                            texts.Add(If(text Is Nothing, f.Text, CStr(text.GetValue(f))))
                            f.Close()
                        End If
                    Next
                End Sub
            t.Start()
            act()
        End Using
        Return texts
    End Function
End Module
