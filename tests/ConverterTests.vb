' The converters keep their state in Shared fields.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Calls the converters as MainWindow does, with the window's default options unless a test
''' names another.
''' </summary>
Public Class ConverterTests

    ''' <summary>
    ''' Every non-empty result of ToML begins with this prefix, including its CRLF, so tests build
    ''' the expected text as Head &amp; body &amp; "&lt;/math&gt;".
    ''' </summary>
    Const Head As String = "<math xmlns='http://www.w3.org/1998/Math/MathML' mode='display'>" & vbCrLf

    ''' <summary>
    ''' Puts the options in an order that suits the tests and passes them on in ConvertToMathML's
    ''' positional order, where missingOp comes before preserveAll; the keep characters are always ⸨
    ''' and ⸩.
    ''' </summary>
    Private Shared Function ToML(s As String, Optional decimalSign As String = ".", Optional thousandsSign As String = ",",
                                 Optional preserveAll As Boolean = False, Optional missingOp As Boolean = True) As String
        Return ConvertStringToMathML.ConvertToMathML(s, decimalSign, thousandsSign, missingOp, preserveAll, "⸨", "⸩", False)
    End Function

    ''' <summary>
    ''' Always passes "." and "," as the signs, so only the operator, bracket and keep-character
    ''' options vary between tests.
    ''' </summary>
    Private Shared Function ToStr(ml As String, Optional missingOp As Boolean = True, Optional omitBR As Boolean = True,
                                  Optional keepLeft As String = "⸨", Optional keepRight As String = "⸩") As String
        Return MathMLToString.ConvertToString(ml, ".", ",", missingOp, omitBR, False, keepLeft, keepRight)
    End Function

    <Fact>
    Public Sub StringToMathML_PowerFractionAndRoot()
        ' The square root's argument gets its own mrow inside msqrt, and the fraction's numerator
        ' gets a further mrow; the + stays outside the mfrac, so / binds only sqrt(y) and 2.
        Assert.Equal(Head & "<msup><mi>x</mi><mn>2</mn></msup><mo>+</mo><mfrac><mrow><msqrt><mrow><mi>y</mi></mrow></msqrt></mrow><mn>2</mn></mfrac></math>",
                     ToML("x^2+sqrt(y)/2"))
    End Sub

    <Fact>
    Public Sub MathMLToString_NumericAndNamedReferences()
        ' Both the numeric reference &#x2212; and the named reference &PlusMinus; come back as
        ' characters, not as entity text.
        Assert.Equal("x−1±y", ToStr("<math><mi>x</mi><mo>&#x2212;</mo><mn>1</mn><mo>&PlusMinus;</mo><mi>y</mi></math>"))
    End Sub

    <Fact>
    Public Sub Samples_AreNumberedAndConvert()
        ' Samples.txt is read from the working directory and split on CRLF, so a file with LF-only
        ' endings becomes one line and fails the header checks.
        Dim lines = Split(IO.File.ReadAllText("Samples.txt"), vbCrLf)
        ' The loop treats lines(0) as a header, so the file must begin with a "--" line.
        Assert.StartsWith("--", lines(0))
        Dim n = 0
        Dim i = 0
        Do While i < lines.Length
            Dim header = lines(i)
            n += 1
            ' Samples must be numbered in order, starting at 1.
            Assert.Contains("Sample " & n, header)
            Dim body = ""
            i += 1
            ' The body takes every line up to the next "--" header, and each line gets a CRLF
            ' appended, so the body ends with one.
            Do While i < lines.Length AndAlso Not lines(i).StartsWith("--")
                body &= lines(i) & vbCrLf
                i += 1
            Loop
            ' A header ending in "-" marks a plain-text sample that must convert both ways, and
            ' "no*" in the header turns off missing-operator insertion. Any other sample is MathML
            ' fed straight to ToStr, unless its body begins with "\".
            If header.EndsWith("-") Then
                Dim ml = ToML(body, missingOp:=Not header.Contains("no*"))
                Assert.StartsWith("<math", ml)
                Assert.NotEqual("", ToStr(ml))
            ElseIf Not body.StartsWith("\") Then
                Assert.NotEqual("", ToStr(body))
            End If
        Loop
        ' Fails if the file holds fewer than two samples.
        Assert.True(n > 1)
    End Sub

    ''' <summary>
    ''' "   " gives an empty result with no Head. In quoted text, spaces become &amp;nbsp;, and ""
    ''' gives an empty mtext. "2x" gains &lt;mo&gt;*&lt;/mo&gt; because missingOp defaults to True.
    ''' A CRLF becomes an mspace line break. Parentheses vanish in (a+b)*c but stay as mo inside
    ''' msup for (a+b)^2.
    ''' </summary>
    <Theory>
    <InlineData("   ", "")>
    <InlineData("2x+""area of circle""", "<mn>2</mn><mo>*</mo><mi>x</mi><mo>+</mo><mtext>area&nbsp;of&nbsp;circle</mtext>")>
    <InlineData("""a<b""+x", "<mtext>a&lt;b</mtext><mo>+</mo><mi>x</mi>")>
    <InlineData("a+""""+b", "<mi>a</mi><mo>+</mo><mtext></mtext><mo>+</mo><mi>b</mi>")>
    <InlineData("a+b" & vbCrLf & "c", "<mi>a</mi><mo>+</mo><mi>b</mi><mspace linebreak='newline' /><mi>c</mi>")>
    <InlineData("f'(x)", "<msup><mi>f</mi><mi>'</mi></msup><mrow><mi>x</mi></mrow>")>
    <InlineData("sin^(-1)(x)", "<msup><mo>sin</mo><mrow><mo>-</mo><mn>1</mn></mrow></msup><mrow><mi>x</mi></mrow>")>
    <InlineData("¡∑_(i=1)^n▒i^2", "<munderover><mo>∑</mo><mrow><mi>i</mi><mo>=</mo><mn>1</mn></mrow><mi>n</mi></munderover><msup><mi>i</mi><mn>2</mn></msup>")>
    <InlineData("‼∫_0^1▒x", "<msubsup><mo>∫</mo><mo>0</mo><mo>1</mo></msubsup><mi>x</mi>")>
    <InlineData("&#8230;+&mldr;", "<mtext>…</mtext><mo>+</mo><mo>…</mo>")>
    <InlineData("(a+b)*c", "<mrow><mi>a</mi><mo>+</mo><mi>b</mi></mrow><mo>*</mo><mi>c</mi>")>
    <InlineData("(a+b)^2", "<msup><mrow><mrow><mo>(</mo><mi>a</mi><mo>+</mo><mi>b</mi><mo>)</mo></mrow></mrow><mn>2</mn></msup>")>
    Public Sub StringToMathML_Rules(s As String, body As String)
        ' An empty expected body means the whole output must be empty.
        Assert.Equal(If(body = "", "", Head & body & "</math>"), ToML(s))
    End Sub

    <Fact>
    Public Sub StringToMathML_PreserveKeepsParentheses()
        ' With preserveAll the parentheses stay as mo elements in the mrow.
        Assert.Equal(Head & "<mrow><mo>(</mo><mi>a</mi><mo>+</mo><mi>b</mi><mo>)</mo></mrow><mo>*</mo><mi>c</mi></math>",
                     ToML("(a+b)*c", preserveAll:=True))
    End Sub

    <Fact>
    Public Sub StringToMathML_SignsReadOneNumber()
        ' With "," as the decimal sign and "." as the thousands sign, "1.234,5" stays one mn. An
        ' empty thousands sign still reads "1.5" as a single number.
        Assert.Equal(Head & "<mn>1.234,5</mn><mo>+</mo><mi>x</mi></math>", ToML("1.234,5+x", ",", "."))
        Assert.Equal(Head & "<mn>1.5</mn><mo>+</mo><mi>x</mi></math>", ToML("1.5+x", ".", ""))
    End Sub

    <Fact>
    Public Sub StringToMathML_UnmatchedBracketsThrow()
        ' Assert.Throws(Of Exception) matches only the exact Exception type, not a subclass, and
        ' the message is compared word for word.
        Dim ex = Assert.Throws(Of Exception)(Function() ToML("{[a]}"))
        Assert.Equal("Error in parentheses or brackets.", ex.Message)
    End Sub

    ''' <summary>
    ''' Each fraction is wrapped in parentheses, and so is its mrow numerator. mroot surrounds its
    ''' base with the keep characters. A fraction with linethickness='0' becomes the factorial
    ''' formula. An mtable passes through as MathML inside &lt;math&gt;(…)&lt;/math&gt;. Stretchy
    ''' true and false show as ⇈ and ↓.
    ''' </summary>
    <Theory>
    <InlineData("<mfrac><mrow><mi>a</mi><mo>+</mo><mn>1</mn></mrow><mi>b</mi></mfrac>", "((a+1)/b)")>
    <InlineData("<msqrt><mi>x</mi><mo>+</mo><mn>1</mn></msqrt>", "sqrt(x+1)")>
    <InlineData("<mroot><mi>x</mi><mn>3</mn></mroot>", "⸨x⸩^(1/3)")>
    <InlineData("<msub><mi>x</mi><mn>1</mn></msub>", "x_1")>
    <InlineData("<munderover><mo>∑</mo><mrow><mi>i</mi><mo>=</mo><mn>1</mn></mrow><mi>n</mi></munderover><mi>i</mi>", "¡∑_i=1^n▒i")>
    <InlineData("<msubsup><mo>∫</mo><mn>0</mn><mn>1</mn></msubsup><mi>x</mi>", "‼∫_0^1▒x")>
    <InlineData("<mfenced><mi>a</mi><mo>+</mo><mi>b</mi></mfenced>", "⸨a+b⸩")>
    <InlineData("<mfenced open='[' close=']'><mi>a</mi><mo>+</mo><mi>b</mi></mfenced>", "[a+b]")>
    <InlineData("<mtable><mtr><mtd><mi>a</mi></mtd><mtd><mi>b</mi></mtd></mtr><mtr><mtd><mn>1</mn></mtd></mtr></mtable>",
                "<math>(<mtable><mtr><mtd>a</mtd><mtd>b</mtd></mtr><mtr><mtd>1</mtd></mtr></mtable>)</math>")>
    <InlineData("<mfrac linethickness='0'><mi>n</mi><mi>k</mi></mfrac>", "(n!)/(k!*⸨n-k⸩!)")>
    <InlineData("<mover accent='true'><mi>x</mi><mo>^</mo></mover>", "x̂")>
    <InlineData("<mtext>area of circle</mtext><mo>=</mo><mi>π</mi><msup><mi>r</mi><mn>2</mn></msup>", """area of circle""=π*r^2")>
    <InlineData("<mi>a</mi><mspace linebreak='newline'/><mi>b</mi>", "a" & vbCrLf & "b")>
    <InlineData("<mo stretchy='true'>(</mo><mi>a</mi><mo stretchy='false'>)</mo>", "⸨⇈a↓⸩")>
    <InlineData("<mn>2</mn><mi>x</mi>", "2*x")>
    Public Sub MathMLToString_Elements(body As String, expected As String)
        ' Each body is wrapped in a math element before it is converted.
        Assert.Equal(expected, ToStr("<math>" & body & "</math>"))
    End Sub

    <Fact>
    Public Sub MathMLToString_WithoutMissingOperators()
        ' With missingOp False, neighbouring items are joined by a space instead of "*".
        Assert.Equal("2 x", ToStr("<math><mn>2</mn><mi>x</mi></math>", missingOp:=False))
    End Sub

    <Fact>
    Public Sub MathMLToString_OmitBrackets()
        Dim ml = "<math><mi>a</mi><mo>+</mo><mtext>one" & vbCrLf & "two</mtext></math>"
        ' With omitBR at its default of True, the CRLF inside mtext is dropped. Passing False
        ' keeps it.
        Assert.Equal("a+onetwo", ToStr(ml))
        Assert.Equal("a+one" & vbCrLf & "two", ToStr(ml, omitBR:=False))
    End Sub

    <Fact>
    Public Sub MathMLToString_KeepCharacters()
        Dim ml = "<math><mroot><mrow><mi>x</mi><mo>+</mo><mn>1</mn></mrow><mn>3</mn></mroot></math>"
        Assert.Equal("⸨x+1⸩^(1/3)", ToStr(ml))
        ' The keep characters given here take the place of ⸨ and ⸩ around the root's base.
        Assert.Equal("(x+1)^(1/3)", ToStr(ml, keepLeft:="(", keepRight:=")"))
    End Sub

    <Fact>
    Public Sub MathMLToString_CutOffReturnsWhatItGot()
        ' The input stops inside an msqrt that is never closed, so its x comes out bare while the
        ' finished fraction and + are kept.
        Assert.Equal("(a/b)+x", ToStr("<math><mfrac><mi>a</mi><mi>b</mi></mfrac><mo>+</mo><msqrt><mi>x"))
    End Sub
End Class
