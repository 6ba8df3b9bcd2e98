' Runs a WPF window that converts between MathML and a linear string notation, with a WebView2
' control that renders MathML through MathJax and also turns LaTeX into MathML.
' Convert_ToString_Click picks a path from the text in rtbML. MathML is checked as XML, rendered
' and passed to MathMLToString. LaTeX instead loads script.txt and the call ends there.
' webView_NavigationCompleted then injects the LaTeX held in t, and tmr_Tick polls the page until
' MathML appears, writes it to rtbML and calls Convert_ToString_Click again. Samples.txt supplies
' samples in blocks under "--" header lines, which F1, F2 and F12 walk by number.
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Windows.Controls
Imports Microsoft.Web.WebView2.Core
Imports System.Windows.Documents
Imports System.Windows.Media

Partial Public Class MainWindow
    ''' <summary>
    ''' The LaTeX input after JavaScriptStringEncode, ready to sit inside the single-quoted literal
    ''' that webView_NavigationCompleted sends to the page.
    ''' </summary>
    Private t As String
    ''' <summary>
    ''' Polls the LaTeX page for its output every 500 ms once the input has been injected.
    ''' </summary>
    Private WithEvents tmr As New System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Drives the F12 run through the samples, one sample per 1500 ms tick, until Escape or until
    ''' no further sample number is found.
    ''' </summary>
    Private WithEvents tmrF12 As System.Windows.Threading.DispatcherTimer = New System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Number of the sample shown last, taken from its header line; -1 until one is shown. F2 and
    ''' F12 step from it.
    ''' </summary>
    Dim last_ex As Integer = -1
    ''' <summary>
    ''' Counts polls of tmr that found no MathML; tmr_Tick gives up once it passes 10.
    ''' </summary>
    Dim tmrCount As Integer
    ''' <summary>
    ''' True whenever the WebView holds something other than the LaTeX page, so
    ''' webView_NavigationCompleted must not inject input into it.
    ''' </summary>
    Dim IsMathML As Boolean
    ''' <summary>The zoom factor that WebView_ZoomFactorChanged set last.</summary>
    Dim zoomSet As Double
    ''' <summary>Set by Escape, so a tick that awaits a LaTeX result does not restart tmrF12.</summary>
    Dim bF12Stopped As Boolean
    ''' <summary>
    ''' Lines of Samples.txt. A line starting with "--" is a header, and the lines up to the next
    ''' header form one sample.
    ''' </summary>
    Dim vExamples() As String = Array.Empty(Of String)
    ''' <summary>
    ''' Pairs of font file name and family name; rtbSetText and cbFonts_DropDownOpened read only the
    ''' family name at index 1.
    ''' </summary>
    Dim fontNames As String()() = {New String() {"Tahoma", "Tahoma"}, New String() {"STIXTwoText-Regular.otf", "STIX Two Text"},
    New String() {"Lato-Regular.ttf", "Lato"},
New String() {"latinmodern-math.otf", "Latin Modern Math"},
           New String() {"euler.otf", "Neo Euler"}}
    ''' <summary>
    ''' Font pair applied to every Run that rtbSetText builds; MainWindow_Loaded starts it at
    ''' Tahoma.
    ''' </summary>
    Private currentFont As String()

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            currentFont = fontNames(0)
            System.Threading.Thread.CurrentThread.CurrentUICulture = New CultureInfo("en-US")
            cbFonts.Items.Add("-- Select Font --")
            For i As Integer = 0 To fontNames.GetLength(0) - 1
                cbFonts.Items.Add(fontNames(i)(1))

            Next

            ' Index 0 is the placeholder, so cbFonts_SelectionChanged computes -1 and changes
            ' nothing. Combo index k maps to fontNames(k - 1).
            cbFonts.SelectedIndex = 0


            ' GetFullPath resolves the name against the current working directory. A missing file
            ' jumps to the Catch and leaves vExamples empty.
            Dim dir As String = Path.GetFullPath("Samples.txt")
            Using fs As New FileStream(dir, FileMode.Open, FileAccess.Read)
                Using sr As New StreamReader(fs)
                    ' Splitting on CR LF means a file with bare LF endings arrives as one single
                    ' line.
                    vExamples = Split(sr.ReadToEnd, vbCrLf)
                End Using
            End Using
            Dim vItems = New List(Of String)
            vItems.AddRange(vExamples)
            cbSamples.ItemsSource = vItems
            ' Selecting index 0 raises cbSamples_SelectionChanged, which loads the first sample
            ' into the editors.
            cbSamples.SelectedIndex = 0
        Catch ex As Exception
            enableControls()
        End Try
    End Sub

    ''' <summary>
    ''' bOk decides whether the MathML-to-string step at the end runs. It is cleared on every path
    ''' that shows an error and on the LaTeX path, where tmr_Tick calls this method again later.
    ''' </summary>
    Private Sub Convert_ToString_Click(sender As Object, e As RoutedEventArgs) Handles Convert_ToString.Click
        Dim bOk As Boolean = True
        Try
            disableControls()
            Dim sc As String
            Dim s As String
            sc = rtbText(rtbML)
            s = ""
            ' The pattern has no anchor, so any text containing "<math" takes this branch.
            If Regex.IsMatch(sc, "\s*<math") Then
                IsMathML = True
                Try
                    Try
                        ' Dropping runs of &, | and ; turns entity references such as "&alpha;"
                        ' into plain text, so XDocument.Parse does not reject undefined entities.
                        ' Only well-formedness is checked and the parsed result is discarded.
                        Dim sCheckXML = Regex.Replace(sc, "[&\|;]+", "")
                        System.Xml.Linq.XDocument.Parse(sCheckXML)
                    Catch ex As Exception
                        ' sc now holds the error text, so the page below shows the message in
                        ' place of the formula.
                        sc = "Code Is Not valid XML.<br />"
                        sc += ex.Message.Replace(vbCrLf, "<br />").Replace("lprp", "mo")
                        bOk = False
                        ' The XML exception message carries line and position numbers, which
                        ' rtbHighLightError uses to mark the spot in rtbML.
                        rtbHighLightError(ex.Message)
                        enableControls()
                    End Try
                Catch ex As Exception
                    sc = "Code Not valid: parentheses tags not properly nested.<br />"
                    sc += ex.Message.Replace(vbCrLf, "<br />").Replace("lprp", "mo")
                    rtbHighLightError(ex.Message)
                    bOk = False
                    enableControls()
                End Try
                s = "<html><head>" & vbCrLf
                ' Index 0 loads MathJax 2.7.9 with its combined TeX/MathML config. Any other
                ' choice loads MathJax 3 and defines window.UpdateMath, which returns
                ' MathJax.tex2mml for display math.
                If cbMathJax.SelectedIndex = 0 Then
                    s += "<script type =" & Chr(34) & "text/javascript" & Chr(34) &
                        " id=" & Chr(34) & "MathJax-script" & Chr(34) & " async " &
                        " src='https://cdnjs.cloudflare.com/ajax/libs/mathjax/2.7.9/MathJax.js?config=TeX-MML-AM_CHTML'> </script>" &
                        vbCrLf
                Else
                    s += "<script>"
                    s += "window.UpdateMath = function(TeX) {"
                    s += "  return MathJax.tex2mml(TeX, {display:  true});"
                    s += "};"
                    s += "</script>"
                    s += "<script Async src ='https://cdn.jsdelivr.net/npm/mathjax@3/es5/tex-mml-chtml.js'></script>"
                End If
                s += "</head><body style='font-family:Verdana,Arial;height:85%;width:98%;border:0 0 0 0;padding: 0;'>" & vbCrLf
                s += "<table style='border:0 0 0 0;padding:0;height:90%;width:90%;text-align:center;vertical-align: middle;'>"
                s += "<tr><td><div style='font-size: 1.0em;'>" & vbCrLf
                s &= sc & vbCrLf
                s += "<script>"
                s += "MathJax.typesetPromise();"
                s += "</script>"
                s += "</div></td></tr></table></body></html>"
                ' IsMathML was set True above, so the NavigationCompleted raised for this page
                ' does nothing.
                WebView.NavigateToString(s)
            ElseIf Regex.IsMatch(sc, "\s*\\") Then
                IsMathML = False
                ' Conversion to string is deferred here, also when script.txt can't be read.
                ' tmr_Tick calls Convert_ToString_Click again once the MathML has come back and
                ' is in rtbML.
                bOk = False
                ' script.txt is read from the working directory. webView_NavigationCompleted and
                ' tmr_Tick rely on it defining the elements 'MathInput' and 'output' and a
                ' simulateClick function.
                Dim dir As String = Path.GetFullPath("script.txt")
                Using fs As New FileStream(dir, FileMode.Open, FileAccess.Read)
                    Using sr As New StreamReader(fs)
                        s = sr.ReadToEnd
                    End Using
                End Using
                WebView.NavigateToString(s)
                ' Restarts the retry count that tmr_Tick uses for this conversion.
                tmrCount = 0
                ' Escaping doubles backslashes and escapes quotes, so "\frac" is stored as
                ' "\\frac" and survives the JavaScript literal.
                t = System.Web.HttpUtility.JavaScriptStringEncode(sc)
            Else
                ' Neither MathML nor LaTeX: the error page is shown and no conversion runs.
                sc = "<h3>Code Not valid: MathML must start with &lt;math&gt; tag.</h3><br />"
                ' Not the LaTeX page: webView_NavigationCompleted leaves it alone.
                IsMathML = True
                WebView.NavigateToString(sc)
                bOk = False
                enableControls()
            End If
        Catch ex As Exception
            ' The LaTeX page could not be loaded: its error is shown instead of a conversion.
            If Not bOk AndAlso Not IsMathML Then
                IsMathML = True
                WebView.NavigateToString(ex.ToString)
                enableControls()
            End If
        End Try

        ' Reads rtbML afresh, because sc may have been replaced by an error message above.
        Try
            If Not bOk Then
                Exit Try
            End If
            ' The text boxes give the decimal sign, the thousands separator and the parenthesis
            ' pair; the check boxes pass as nullable Booleans.
            rtbSetText(rtbString, MathMLToString.ConvertToString(rtbText(rtbML), tbSignoDecimal.Text, tbSeparadorMiles.Text, chkMissingOp.IsChecked, OmitBR.IsChecked, rbtAll.IsChecked, tbLeftParenthesis.Text, tbRightParenthesis.Text))
            enableControls()
        Catch ex As Exception
            WebView.NavigateToString(ex.ToString)
            enableControls()
        End Try

    End Sub

    Private Sub ConvertToMathML_Click(sender As Object, e As RoutedEventArgs) Handles ConvertToMathML.Click
        ToMathML()
    End Sub

    ''' <summary>
    ''' Converts the string in rtbString into MathML in rtbML, synchronously. On failure the
    ''' exception text goes to the WebView with IsMathML set, so the navigation handler leaves that
    ''' page alone.
    ''' </summary>
    Public Function ToMathML() As Threading.Tasks.Task

        Try
            disableControls()
            Dim s = ConvertStringToMathML.ConvertToMathML(rtbText(rtbString), tbSignoDecimal.Text, tbSeparadorMiles.Text, chkMissingOp.IsChecked, rbtAll.IsChecked, tbLeftParenthesis.Text, tbRightParenthesis.Text, chkStretchy.IsChecked)
            rtbSetText(rtbML, s)
        Catch ex As Exception
            IsMathML = True
            WebView.NavigateToString(ex.ToString)
        Finally
            enableControls()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Rewriting both editors through rtbSetText applies the new family, and it also discards any
    ''' highlighting rtbHighLightError added.
    ''' </summary>
    Private Sub cbFonts_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles cbFonts.SelectionChanged
        Dim i As Integer
        i = cbFonts.SelectedIndex - 1
        If i >= 0 Then
            currentFont = fontNames(i)
            rtbSetText(rtbML, rtbText(rtbML))
            rtbSetText(rtbString, rtbText(rtbString))

        End If
    End Sub

    Private Sub cbSamples_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles cbSamples.SelectionChanged
        Dim i As Integer
        i = cbSamples.SelectedIndex
        Try
            If i < 0 Then Exit Try
            ' A selected header moves i to the first line of its sample.
            If Microsoft.VisualBasic.Left(vExamples(i), 2) = "--" Then
                i += 1
            End If
            Dim m1 = 0
            Dim ix As Integer
            ' Finds the next header; i ends on the sample's last line, or on the file's last line
            ' when no header follows.
            For ix = i To vExamples.Length - 1
                If Microsoft.VisualBasic.Left(vExamples(ix), 2) = "--" Then
                    i = ix - 1
                    Exit For
                End If
            Next
            If ix >= vExamples.Length Then
                i = vExamples.Length - 1
            End If

            ' Walks back to the sample's header, so m1 becomes its first line. With no header
            ' before it, m1 stays 0 and vExamples(m1 - 1) below throws into the Catch.
            For ix = i - 1 To 0 Step -1
                If Microsoft.VisualBasic.Left(vExamples(ix), 2) = "--" Then
                    m1 = ix + 1
                    Exit For
                End If
            Next
            Dim t = ""
            For ix = m1 To i
                t += vExamples(ix) + vbCrLf
            Next
            ' A header ending in "-" marks a string sample. It goes to rtbString and is converted
            ' to MathML and back; any other sample is MathML or LaTeX for rtbML.
            If Microsoft.VisualBasic.Right(vExamples(m1 - 1), 1) = "-" Then

                rtbSetText(rtbString, t)
                rtbSetText(rtbML, "")

                ' btnToggle_Click flips the mode, so it is called only when the label does not
                ' already read "Preserve".
                If Not rbtSome.Content.ToString.StartsWith("Preserve") Then
                    btnToggle_Click(Nothing, Nothing)
                End If

                ConvertToMathML_Click(Nothing, Nothing)
                Convert_ToString_Click(Nothing, Nothing)
            Else
                rtbSetText(rtbML, t)
            End If
            ' The first digit run in the header becomes last_ex. Only an overflowing number makes
            ' TryParse fail, and that sets last_ex to 0.
            Dim mr As Match = Regex.Match(vExamples(m1 - 1), "\d+")
            If mr.Success Then
                Integer.TryParse(mr.Value, last_ex)
            End If
            ' Moving the selection to the header raises this handler once more when a content line
            ' was picked, and that pass loads the same sample again. Picking the header itself
            ' raises nothing here.
            cbSamples.SelectedIndex = m1 - 1
            ' SelectedValue is now the header line; "no*" in it unchecks chkMissingOp, which turns
            ' it red.
            If cbSamples.SelectedValue.ToString.IndexOf("no*") = -1 Then
                chkMissingOp.IsChecked = True
            Else
                chkMissingOp.IsChecked = False
            End If
        Catch ex As System.Exception
            enableControls()
        End Try

    End Sub

    Private Sub btnClear_Click(sender As Object, e As RoutedEventArgs) Handles btnClear.Click
        Try
            rtbSetText(rtbML, "")
            rtbML.Focus()
        Catch ex As System.Exception
            enableControls()
        End Try
    End Sub

    Private Sub btnCopy_Click(sender As Object, e As RoutedEventArgs) Handles btnCopy.Click
        Try
            Clipboard.SetText(rtbText(rtbML))
        Catch ex As Exception
            enableControls()
        End Try

    End Sub

    ''' <summary>
    ''' disableControls never disables rtbML, so this line only matters if rtbML was disabled
    ''' elsewhere. Exceptions are ignored, so calling it from any Catch cannot throw again.
    ''' </summary>
    Sub enableControls()
        Try
            Convert_ToString.IsEnabled = True
            ConvertToMathML.IsEnabled = True
            cbSamples.IsEnabled = True
            btnClear.IsEnabled = True
            btnCopy.IsEnabled = True
            rtbML.IsEnabled = True
            rtbString.IsEnabled = True

        Catch e As System.Exception

        End Try
    End Sub
    Sub disableControls()
        Try
            Convert_ToString.IsEnabled = False
            ConvertToMathML.IsEnabled = False
            cbSamples.IsEnabled = False
            btnClear.IsEnabled = False
            btnCopy.IsEnabled = False
            rtbString.IsEnabled = False
        Catch e As System.Exception

        End Try
    End Sub

    Function rtbHighLightError(sErr As String) As String
        Dim s = ""
        Try
            ' Only the order of the numbers counts: the first pair is line and 1-based position,
            ' and an optional second pair is the end.
            Dim mc As MatchCollection = Regex.Matches(sErr, "\d+")
            Dim r1 = Integer.Parse(mc(0).Value)
            Dim c1 = Integer.Parse(mc(1).Value) - 1
            Dim r2, c2 As Integer
            If mc.Count < 4 Then
                r2 = r1
                c2 = c1 + 1
            Else
                r2 = Integer.Parse(mc(2).Value)
                c2 = Integer.Parse(mc(3).Value) - 1
            End If
            Dim slines() = rtbText(rtbML).Split(vbCrLf)
            Dim i As Integer
            Dim ib As Integer = 0
            For i = 0 To r1 - 2
                ib += slines(i).Length + 2
            Next
            Dim caretPos As TextPointer = rtbML.Document.ContentStart
            rtbML.CaretPosition = caretPos
            ' The paragraph and run starts count as two symbols before the text.
            Dim b As TextPointer = rtbML.Document.ContentStart.GetPositionAtOffset(ib + c1 + 2)
            ' Carries on from where the first loop stopped, so ib reaches the start of line r2.
            For i = i To r2 - 2
                ib += slines(i).Length + 2
            Next
            rtbML.Focus()
            Dim e As TextPointer = rtbML.Document.ContentStart.GetPositionAtOffset(ib + c2 + 2)

            Dim sel As New TextRange(b, e)
                sel.ApplyPropertyValue(TextElement.BackgroundProperty, Brushes.DarkBlue)
                sel.ApplyPropertyValue(TextElement.ForegroundProperty, Brushes.White)

            rtbML.CaretPosition = b
        Catch ex As System.Exception
            s = ""
            enableControls()
        End Try
        Return s
    End Function

    ''' <summary>
    ''' Returns the plain text of the whole document. When the TextRange cannot be built, txtRange
    ''' stays Nothing and reading Text throws to the caller.
    ''' </summary>
    Function rtbText(rtb As RichTextBox) As String
        Dim txtRange As TextRange = Nothing
        Try
            txtRange = New TextRange(rtb.Document.ContentStart, rtb.Document.ContentEnd)
        Catch ex As Exception
            enableControls()
        End Try
        Return txtRange.Text
    End Function
    ''' <summary>
    ''' Replaces the whole document with one Paragraph holding one Run in the current font family,
    ''' so earlier formatting is lost and line breaks remain inside the Run.
    ''' </summary>
    Sub rtbSetText(rtb As RichTextBox, s As String)
        Try
            Dim flowDoc As New FlowDocument
            Dim doc As New Run(s)
            doc.FontFamily = New FontFamily(currentFont(1))
            Dim mypara As New Paragraph()
            mypara.Inlines.Add(doc)
            flowDoc.Blocks.Add(mypara)
            rtb.Document = flowDoc
        Catch ex As Exception
            enableControls()
        End Try
    End Sub

    ''' <summary>
    ''' Ctrl plus wheel scales the MathML editor in steps of 0.2. The bound is checked before the
    ''' step, so 19.9 can become 20.1. Marking the event handled stops the scroll.
    ''' </summary>
    Private Sub Scale0_MouseWheel(sender As Object, e As Input.MouseWheelEventArgs) Handles rtbML.MouseWheel
        Try
            If Input.Keyboard.IsKeyDown(Input.Key.LeftCtrl) Or Input.Keyboard.IsKeyDown(Input.Key.RightCtrl) Then
                If e.Delta > 0 Then
                    If Scale0.Value < 20 Then Scale0.Value += 0.2
                ElseIf e.Delta < 0 Then
                    If Scale0.Value > 1 Then Scale0.Value -= 0.2
                End If
                e.Handled = True
            End If
        Catch ex As Exception
            enableControls()
        End Try
    End Sub

    ''' <summary>
    ''' Same zoom rule as Scale0_MouseWheel, applied to the string editor through Scale.
    ''' </summary>
    Private Sub Scale_MouseWheel(sender As Object, e As Input.MouseWheelEventArgs) Handles rtbString.MouseWheel
        Try
            If Input.Keyboard.IsKeyDown(Input.Key.LeftCtrl) Or Input.Keyboard.IsKeyDown(Input.Key.RightCtrl) Then
                If e.Delta > 0 Then
                    If Scale.Value < 20 Then Scale.Value += 0.2
                ElseIf e.Delta < 0 Then
                    If Scale.Value > 1 Then Scale.Value -= 0.2
                End If
                e.Handled = True
            End If
        Catch ex As Exception
            enableControls()
        End Try
    End Sub

    ''' <summary>
    ''' A new zoom is stored and then set 0.001 higher and back. The 0.002 window is wider than that
    ''' nudge, so for a user zoom of 1.25 the echoes at 1.251 and 1.25 both leave at once.
    ''' </summary>
    Private Sub WebView_ZoomFactorChanged(sender As Object, e As EventArgs) Handles WebView.ZoomFactorChanged
        Try
            Dim i As Double = WebView.ZoomFactor
            ' The two settings below raise this event again; those echoes are left alone.
            If Math.Abs(i - zoomSet) < 0.002 Then Exit Try
            zoomSet = i
            WebView.ZoomFactor = i + 0.001
            WebView.ZoomFactor = i
        Catch ex As Exception
            enableControls()
        End Try
    End Sub

    ''' <summary>
    ''' Escape ends an F12 run. F1 asks for a sample number and F2 takes last_ex + 1; both force
    ''' Preserve mode first. F12 starts the timed run.
    ''' </summary>
    Private Sub MainWindow_KeyUp(sender As Object, e As Input.KeyEventArgs) Handles Me.KeyUp
        Try
            If e.Key = Input.Key.Escape Then
                tmrF12.Stop()
                bF12Stopped = True
                e.Handled = True
            End If
            Dim i As Integer
            If e.Key = Input.Key.F1 OrElse e.Key = Input.Key.F2 Then
                e.Handled = True
                If Not rbtSome.Content.ToString.StartsWith("Preserve") Then
                    btnToggle_Click(Nothing, Nothing)
                End If
                Dim t As String
                If e.Key = Input.Key.F1 Then
                    i = last_ex - 1
                    ' Cancelling the box returns an empty string, so TryParse fails and nothing
                    ' changes.
                    t = InputBox("Please enter a Sample Number: ")
                Else
                    i = last_ex + 1
                    t = i.ToString
                End If
                ' A successful TryParse overwrites i, so the entered or next number is what gets
                ' searched for.
                If Integer.TryParse(t, i) Then
                    Dim s As String = "Sample " + i.ToString
                    Dim ii As Integer
                    Dim last_mr As Integer = 0
                    Dim mr As Match
                    ' Stops at the first line containing "Sample n", which is a substring match,
                    ' so "Sample 1" also matches a line reading "Sample 12". last_mr keeps the
                    ' last sample number seen, and when the search fails that is the file's final
                    ' one.
                    For ii = 0 To vExamples.Length - 1
                        mr = Regex.Match(vExamples(ii), "Sample (\d+)")
                        If mr.Success Then
                            Integer.TryParse(mr.Groups(1).Value, last_mr)
                        End If
                        If InStr(vExamples(ii), s) Then
                            Exit For
                        End If
                    Next
                    If ii < vExamples.Length Then
                        cbSamples.SelectedIndex = ii
                    Else
                        MsgBox("Last Sample Number is #" + last_mr.ToString)
                    End If
                    ' last_ex takes the requested number even when no sample matched.
                    last_ex = i
                End If
            ElseIf e.Key = Input.Key.F12 Then
                e.Handled = True
                ' bF12Stopped is cleared so the first tick that awaits LaTeX may restart the
                ' timer.
                tmrF12.Interval = New TimeSpan(0, 0, 0, 0, 1500)
                bF12Stopped = False
                tmrF12.Start()
            End If
        Catch ex As Exception
            enableControls()
        End Try
    End Sub

    Private Sub chkMissingOp_Checked(sender As Object, e As RoutedEventArgs) Handles chkMissingOp.Checked
        chkMissingOp.Foreground = Brushes.Black
    End Sub

    Private Sub chkMissingOp_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkMissingOp.Unchecked
        chkMissingOp.Foreground = Brushes.Red
    End Sub

    Private Sub cbFonts_DropDownOpened(sender As Object, e As EventArgs) Handles cbFonts.DropDownOpened
        Try
            For i As Integer = 1 To cbFonts.Items.Count - 1
                If currentFont(1) = cbFonts.Items(i).ToString() Then
                    cbFonts.SelectedIndex = i
                    Exit For
                End If
            Next

        Catch ex As Exception

        End Try
    End Sub

    Private Sub rbtSome_Checked(sender As Object, e As RoutedEventArgs) Handles rbtSome.Checked
        rbtSome.Foreground = Brushes.Red
    End Sub

    Private Sub rbtSome_Unchecked(sender As Object, e As RoutedEventArgs) Handles rbtSome.Unchecked
        rbtSome.Foreground = Brushes.Black
    End Sub

    ''' <summary>
    ''' A no-op sent at Background priority blocks until the dispatcher has run its higher-priority
    ''' work, including rendering, so the window repaints between the synchronous steps of an F12
    ''' tick.
    ''' </summary>
    Sub refresh()
        Windows.Application.Current.Dispatcher.Invoke(
                                                            Windows.Threading.DispatcherPriority.Background,
                                                             New Action(Function() 7))
    End Sub

    ''' <summary>
    ''' Any change to rtbML checks rbtSome, and the check guards against the event arriving before
    ''' rbtSome exists.
    ''' </summary>
    Private Sub rtbML_TextChanged(sender As Object, e As TextChangedEventArgs) Handles rtbML.TextChanged
        If rbtSome IsNot Nothing Then
            rbtSome.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' The label's leading "Preserve" is the mode itself. Preserve uses ⸨ and ⸩ as the parenthesis
    ''' pair, and the other mode uses plain ( and ).
    ''' </summary>
    Private Sub btnToggle_Click(sender As Object, e As RoutedEventArgs)
        If rbtSome.Content.ToString.StartsWith("Preserve") Then
            rbtSome.Content = "Do not preserve"
            tbLeftParenthesis.Text = "("
            tbRightParenthesis.Text = ")"
        Else
            rbtSome.Content = "Preserve with "
            tbLeftParenthesis.Text = "⸨"
            tbRightParenthesis.Text = "⸩"
        End If
    End Sub

    ''' <summary>
    ''' Shows the assembly version and creates the WebView2 core with the default environment.
    ''' </summary>
    Private Async Sub MainWindow_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        Try
            tbVersion.Text = "Version: " + System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString() + "   "
            Await WebView.EnsureCoreWebView2Async(Nothing)

        Catch ex As Exception
            enableControls()
        End Try
    End Sub

    ''' <summary>
    ''' Also called by tmr_Tick with Nothing arguments, which injects the input and clicks again
    ''' without reloading the page.
    ''' </summary>
    Private Async Sub webView_NavigationCompleted(ByVal sender As Object, ByVal e As CoreWebView2NavigationCompletedEventArgs) Handles WebView.NavigationCompleted
        Try
            If IsMathML Then
                Exit Try
            End If
            disableControls()
            Await WebView.ExecuteScriptAsync("document.getElementById('MathInput').value = '" + t + "';")
            ' After the page's simulateClick runs, tmr starts polling 'output' 500 ms later.
            Await WebView.ExecuteScriptAsync("simulateClick();")
            tmr.Interval = New TimeSpan(0, 0, 0, 0, 500)
            tmr.Start()
        Catch ex As Exception
            enableControls()
        End Try
    End Sub

    ''' <summary>
    ''' Stopping first keeps a new tick from starting while the script call is awaited. A read
    ''' without "/math&gt;" retries through webView_NavigationCompleted for tmrCount 1 to 10, then
    ''' gives up on the 11th.
    ''' </summary>
    Private Async Sub tmr_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmr.Tick
        tmr.Stop()
        Try
            Dim Text As String = Await WebView.ExecuteScriptAsync("document.getElementById('output').value")

            If InStr(Text, "/math>") = 0 Then
                tmrCount += 1
                If tmrCount > 10 Then
                    enableControls()
                Else
                    webView_NavigationCompleted(Nothing, Nothing)
                End If
                Exit Try
            End If
            Dim s As String = Text
            s = s.Replace("\u003C", "<").Replace("\n", vbCrLf)
            If s.StartsWith(Chr(34)) AndAlso s.EndsWith(Chr(34)) Then
                s = s.Substring(1, Len(s) - 2)
            End If
            ' Chr(0) holds escaped backslashes while the other escapes are removed. Example: \"x\"
            ' \\alpha becomes "x" \alpha.
            s = s.Replace("\\", Chr(0)).Replace("\", "").Replace(Chr(0), "\")

            rtbSetText(rtbML, s)
            ' rtbML now starts with "<math", so this call renders the MathML and converts it to a
            ' string.
            Convert_ToString_Click(Nothing, Nothing)
            enableControls()
        Catch ex As Exception
            enableControls()
        Finally
            tmr.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' Each tick loads sample last_ex, runs the conversions and moves last_ex on by one. The empty
    ''' Catch lets the run continue past a failing sample.
    ''' </summary>
    Private Async Sub tmrF12_TickAsync(sender As Object, ByVal e As EventArgs) Handles tmrF12.Tick
        Try
            rbtSome.IsChecked = True
            chkMissingOp.IsChecked = True
            ' A run started with no sample shown begins at sample 1.
            If last_ex < 1 Then
                last_ex = 1
            End If
            Dim s As String = "Sample " + last_ex.ToString
            Dim i, Last_Mr As Integer
            Dim mr As Match
            For i = 0 To vExamples.Length - 1
                mr = Regex.Match(vExamples(i), "Sample (\d+)")
                If mr.Success Then
                    Integer.TryParse(mr.Groups(1).Value, Last_Mr)
                End If
                If InStr(vExamples(i), s) Then
                    Exit For
                End If
            Next
            If i < vExamples.Length Then
                cbSamples.SelectedIndex = i
                cbSamples_SelectionChanged(Nothing, Nothing)
                ' The handler is called directly because assigning an unchanged SelectedIndex
                ' raises no event. rtbML holds no MathML after loading only when the sample is
                ' LaTeX.
                If Not Regex.IsMatch(rtbText(rtbML), "\s*<math") Then
                    ' The timer is paused while the LaTeX result is awaited, so ticks cannot
                    ' overlap. It starts again unless Escape was pressed meanwhile.
                    tmrF12.Stop()
                    Await WaitForML()
                    If Not bF12Stopped Then tmrF12.Start()
                Else
                    Convert_ToString_Click(Nothing, Nothing)
                End If
                ' Lets the window repaint before more synchronous work, since the Sleep calls
                ' below block the UI thread.
                refresh()
                If Not rbtSome.Content.ToString.StartsWith("Preserve") Then
                    btnToggle_Click(Nothing, Nothing)
                End If
                ConvertToMathML_Click(Nothing, Nothing)
                ' Alternates string-to-MathML and MathML-to-string three times, with 200 ms
                ' pauses, on the current editor contents.
                Threading.Thread.Sleep(200)
                Convert_ToString_Click(Nothing, Nothing)
                ConvertToMathML_Click(Nothing, Nothing)
                Threading.Thread.Sleep(200)
                Convert_ToString_Click(Nothing, Nothing)
                ConvertToMathML_Click(Nothing, Nothing)

            Else
                ' No further sample: the decrement here and the increment after the Try cancel
                ' out, so the message names the number before the one that was missing.
                tmrF12.Stop()
                last_ex -= 1
                MsgBox("Last Sample Number is #" + last_ex.ToString)
            End If
        Catch ex As Exception
        Finally
            rbtSome.IsChecked = False
            chkMissingOp.IsChecked = False
        End Try
        ' Runs after every tick, also after an exception, so the next tick takes the following
        ' number.
        last_ex += 1

    End Sub

    ''' <summary>
    ''' Starts the conversion of rtbML and returns after rtbML starts with MathML or after 20 polls
    ''' of 100 ms, about two seconds. It returns "Finished." either way.
    ''' </summary>
    Public Async Function WaitForML() As Threading.Tasks.Task(Of String)
        Try
            Convert_ToString_Click(Nothing, Nothing)
            Dim s As String = ""
            Dim x As Integer = 0
            Do
                s = rtbText(rtbML)
                Await Threading.Tasks.Task.Delay(100)
                x += 1
            Loop Until Regex.IsMatch(s, "\s*<math") OrElse x >= 20
        Catch ex As Exception
        End Try
        Return "Finished."
    End Function


End Class
