' Converts a plain linear math string into MathML markup. ConvertToMathML first builds Shared
' Regex patterns for numbers, variables and operators from its options and from two tab-separated
' entity files, then passes the prepared string to EvaluateFromInnerToOuter. That method sets
' quoted text aside and repeatedly takes an innermost bracketed group. It tokenises the group with
' TotalTokenRegex, turns the tokens into MathML with the nested ParseStringToML, and replaces the
' group in the string by a numeric name. At the end the names are expanded back and the bracket
' marks are rewritten as <mo> elements. The patterns and bracket settings live in Shared fields
' that ConvertToMathML must set before the other methods can use them, so each call overwrites
' them for the next.
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Text
' 3 options are evaluated: 1)Parentheses or Braces  { {a, b, c }, 2 x }
'                          2) Brackets []             [ 4 ]
'                          3) Pipes    ||             | -x |

Public Class ConvertStringToMathML

    Private Shared bVerifyMatch As Boolean = False

    Private Shared CI As System.Globalization.CultureInfo
    ''' <summary>
    ''' Alternation of function names. At one position Regex tries alternatives left to right, so a
    ''' longer name such as log10 or cosh must come before a name it starts with (log, cos), or the
    ''' shorter one would win. It is matched against tokens in Get_Tag_And_Advance, in the ^(-1)
    ''' rewrites and when the implied * after a function is removed.
    ''' </summary>
    Friend Const sSomeFn As String =
    "ζ|Γ|∑|∏|∫|" &
    "log10|log2|log|exp|" &
    "arcsin|arccos|arctan|arcsec|arccsc|" &
    "arsech|arcsch|arcoth|" &
    "acosh|acoth|acsch|asech|asinh|atanh|" &
    "arcosh|arsinh|artanh|" &
    "floor|round|" &
    "norm|conj|" &
    "coth|csch|sech|" &
    "acos|acot|acsc|asec|asin|atan|" &
    "cosh|sign|sinh|" &
    "sqrt|tanh|" &
    "abs|cos|cot|csc|exp|log|sec|sin|sqr|tan|" &
    "ln|re|im"

    ''' <summary>
    ''' Offset for the names that stand in for evaluated groups: group k is written as k + altValue,
    ''' so the first group is 1000010. RemoveParentheses reads any &lt;mn&gt; from altValue up to
    ''' altValue + 999 as such a name.
    ''' </summary>
    Private Shared altValue As Integer = 1000010

    ''' <summary>
    ''' Operator alternatives under the named group op, which ParseStringToML tests through
    ''' Groups("op"). The pattern ends in '| )'. ConvertToMathML inserts the operators read from the
    ''' entity files in front of that '| ' and then removes the '| ', which also drops the
    ''' lone-space alternative.
    ''' </summary>
    Friend Const OperatorPatternInitial As String =
        "(?<op>" &
        "[\u0302-\u0304]|" & ' combining accents
        "\||;|,|:|.|º|×|\[|\]|{|}|→|±|∈|" &
        ",|" & ' decimal point when Spanish settings
        "-|−|\=|\<|\>|≠|≈|≤|≥|\+|\*|▒|\/|\^|_|" &
        "nand|mod|and|nor|xor|not|or|%|!|" &
        "\(|\)|" &
        "\&[^;]+;| )"


    ''' <summary>
    ''' Pattern for one &lt;mtext&gt; element and its content. As one alternative of TotalTokenRegex
    ''' it makes a preserved text such as &lt;mtext&gt;0&lt;/mtext&gt; a single token, and
    ''' Get_Tag_And_Advance uses it to pass such tokens through unchanged.
    ''' </summary>
    Friend Const text As String = "<mtext[^>]*>((?:(?!\<\/?mtext\b[^>]>).)*?)<\/mtext>"
    ''' <summary>
    ''' Copy of the bMissingOperators option, passed to ParseStringToML.Evaluate for every group.
    ''' </summary>
    Friend Shared bMissingOp As Boolean
    ''' <summary>
    ''' Characters that stand for parentheses the caller wants kept, ⸨ and ⸩ by default. They form
    ''' the last pair of LeftParenthesisChars and RightParenthesisChars and are added to the group
    ''' tokeniser as single tokens.
    ''' </summary>
    Friend Shared sKeepLP As String
    Friend Shared sKeepRP As String


    ''' <summary>
    ''' Tokeniser built by ConvertToMathML on each call; EvaluateFromInnerToOuter extends its
    ''' pattern with the bracket marks.
    ''' </summary>
    Friend Shared TotalTokenRegex As Regex

    Friend Shared sVar As String
    Friend Shared sNum As String
    Friend Shared OperatorPattern As String

    ''' <summary>
    ''' LeftParenthesisChars and RightParenthesisChars are index-aligned: the opener at position k
    ''' pairs with the closer at position k. The group search in EvaluateFromInnerToOuter and the
    ''' exponent handling in Parse rely on this.
    ''' </summary>
    Friend Shared LeftParenthesisChars As String
    Friend Shared LeftParenthesisRegex As Regex
    Friend Shared RightParenthesisChars As String
    Friend Shared RightParenthesisRegex As Regex


    Friend Shared bStretchy As Boolean
    ''' <summary>
    ''' Set from the preserveAllLPRP option, and forced to False when the kept left character is
    ''' itself (.
    ''' </summary>
    Friend Shared bPreserveAllLPRP As Boolean
    ''' <summary>
    ''' Convert a string to a MathML string.
    ''' </summary>
    ''' <param name="s">The string to convert</param>
    ''' <param name="_signoDecimal"></param>
    ''' <param name="_separadorMiles"></param>
    ''' <param name="bMissingOperators">specifies if missing operators are exist</param>
    ''' <param name="preserveAllLPRP">Specifies if every pair of parenthesis must be kept, even if they aren`t necessary</param>
    ''' <param name="sCharLeftParenthesis">when preserveAllLPRP is True, the characters used to replace parentheses mat be specified.<br></br>The character must not be present at String s to convert.</param>
    ''' <param name="sCharRightParenthesis">when preserveAllLPRP is True, the characters used to replace parentheses mat be specified.<br></br>The character must not be present at String s to convert.</param>
    ''' <returns>The String containing the MathML code</returns>
    ''' <remarks>
    ''' https://www.w3.org/Math/draft-spec/mathml.html
    ''' </remarks>
    Public Shared Function ConvertToMathML(s As String,
                                           Optional _signoDecimal As String = ".",
                                           Optional _separadorMiles As String = ",",
                                           Optional bMissingOperators As Boolean = True,
                                           Optional preserveAllLPRP As Boolean = True,
                                           Optional sCharLeftParenthesis As String = "⸨",
                                           Optional sCharRightParenthesis As String = "⸩",
                                           Optional bStretchyParentheses As Boolean = True) As String

        Dim math As String

        Try

            ' The steps up to the end of the file reading set Shared state that
            ' EvaluateFromInnerToOuter and ParseStringToML read later. An exception in this Try is
            ' swallowed, so conversion carries on with whatever patterns were built so far.
            bPreserveAllLPRP = preserveAllLPRP
            sKeepLP = sCharLeftParenthesis
            sKeepRP = sCharRightParenthesis

            If sKeepLP = "" Then sKeepLP = "⸨"
            If sKeepRP = "" Then sKeepRP = "⸩"

            ' Marks used in the string for the bracket kinds: ( and ♂ for plain parentheses, then
            ' ☼, [, { and •, with the kept character last. The closers in RightParenthesisChars
            ' line up with them by position.
            LeftParenthesisChars = "(☼[{•♂" & sKeepLP
            LeftParenthesisRegex = New Regex("[\(☼\[{•♂" & sKeepLP & "]")

            RightParenthesisChars = ")►]}◘♀" & sKeepRP
            RightParenthesisRegex = New Regex("[\)►\]}◘♀" & sKeepRP & "]")

            ' Kept parentheses equal to ( cannot be told apart from ordinary ones, so preserving
            ' all pairs is switched off; the group tokeniser then also leaves the kept characters
            ' out.
            If sKeepLP = "(" Then
                bPreserveAllLPRP = False
            End If

            bStretchy = bStretchyParentheses

            Dim sm As String = _separadorMiles
            ' Character 160 is the no-break space; when it is the thousands sign, an ordinary
            ' space is accepted too. Any other sign is backslash-escaped. An empty sign leaves
            ' digit groups without a separator.
            If sm = "" Then
            ElseIf Asc(sm) = 160 Then
                sm = "( |" & sm & ")"
            Else
                sm = "\" & sm
            End If

            ' With . and , this reads 12,345.67e-3 as one number: digit groups of three after
            ' the thousands sign, an optional decimal sign with digits, and an optional
            ' exponent. &emsp;, ∞, П and π also count as numbers.
            sNum = "(?<num>&emsp;|∞|П|π|(([0-9]{1,3}" & sm &
                            "[0-9]{3}(?![0-9])|[0-9])+\" & _signoDecimal & "?[0-9]*|[0-9]*\" & _signoDecimal & "?[0-9]+)([eE][-+]?[0-9]+)?)" &
                  "| "
            sNum = Replace(sNum, "| ", "")

            'alfabeto y otras letras
            sVar = "(?<var>[a-zA-Zℙℂ¯\p{L}'″‴ ]+)"

            Dim sRutaArch As String

            ' OperatorPattern restarts from the constant on every call, so operators from the
            ' files are not added twice over repeated calls.
            OperatorPattern = OperatorPatternInitial
            ' Path.GetFullPath resolves the bare file name against the current directory of the
            ' process.
            sRutaArch = Path.GetFullPath("entities-mathml.txt")
            Using oFStream As New FileStream(sRutaArch, FileMode.Open, FileAccess.Read)
                Using oSReader As New StreamReader(oFStream)

                    ' Only the lines after the first 278 are read as rows.
                    For i As Integer = 1 To 278
                        oSReader.ReadLine()
                    Next

                    Do While Not oSReader.EndOfStream
                        Dim tab() As String = oSReader.ReadLine().Split(vbTab)
                        ' A row is used only when it has more than four tab fields and its field 1
                        ' is longer than one character. Mid drops the first character of field 1
                        ' and parses the rest as a decimal code; when that fails, i stays 0 and
                        ' the row goes to Case Else.
                        If tab.Length > 4 AndAlso Len(tab(1)) > 1 Then
                            Dim i As Integer = 0
                            Integer.TryParse(Mid(tab(1), 2), i)
                            Dim tipo As String = ""
                            ' The decimal code picks the row's use. In the v ranges and in 8194 to
                            ' 8195 nothing changes, so such an entity stays in s as one &...;
                            ' token. An o code adds the glyph of field 4 to OperatorPattern. Any
                            ' code outside the listed ranges, and an unreadable one, replaces the
                            ' entity in s.
                            Select Case i
                                Case 192 To 382, 332 To 1120
                                    tipo = "v"
                                Case 8194 To 8195
                                    tipo = ""
                                Case 8531 To 8542
                                    tipo = "n" 'like sNum
                                Case 8704 To 8958, 10752 To 12315
                                    tipo = "o" ' like operators
                                Case 64256 To 64260, 119964 To 120015
                                    tipo = "v"
                                Case Else
                                    ' The names in field 1 and field 3, written as &name;, are
                                    ' both replaced by the glyph of field 4 inside double quotes,
                                    ' so PreserveText later keeps that glyph as <mtext>. A name in
                                    ' a sixth field is replaced by the bare glyph instead.
                                    s = s.Replace("&" & tab(1) & ";", """" & tab(4) & """").Replace("&" & tab(3) & ";", """" & tab(4) & """")
                                    If tab.Length > 5 Then
                                        s = s.Replace("&" & tab(5) & ";", tab(4))
                                    End If

                                    ' revisar: a veces aparece grafema y glifo codificados con el mismo álfanumérico
                                    ' &#x0302; y &ocirc; : ô , grafema + accent.
                                    ' &#xf1; or &ntilde; ñ. Don´t remove

                            End Select

                            ' The glyph goes in front of the '| ' marker, which stays at the end
                            ' for the next insertion: ...;| ) with glyph X becomes ...;|X| ).
                            If tipo = "o" Then
                                OperatorPattern = Replace(OperatorPattern, "| ", "|" & tab(4) & "| ")
                            ElseIf tipo = "n" Then
                                sNum = Replace(sNum, "| ", "|" & tab(4) & "| ")
                            End If
                        End If
                    Loop
                End Using
            End Using

            ' Each row of the second file gives a glyph in field 0 and a kind in field 4; kind o
            ' adds the glyph to OperatorPattern through the same marker.
            sRutaArch = Path.GetFullPath("Entities.txt")
            Using oFStream As New FileStream(sRutaArch, FileMode.Open, FileAccess.Read)
                Using oSReader As New StreamReader(oFStream)

                    Do While Not oSReader.EndOfStream
                        Dim tab() As String = oSReader.ReadLine().Split(vbTab)
                        If tab.Length > 4 Then
                            Select Case tab(4)
                                Case "o"
                                    OperatorPattern = Replace(OperatorPattern, "| ", "|" & tab(0) & "| ")
                                Case "n"
                                    sNum = Replace(sNum, "| ", "|" & tab(0) & "| ")
                            End Select
                        End If
                    Loop
                End Using
            End Using

        Catch ex As Exception
            ' intencionadamente vacío
        End Try
        ' Removing the marker ends the insertions. This runs even when a file could not be read.
        OperatorPattern = OperatorPattern.Replace("| ", "")
        sNum = sNum.Replace("| ", "")

        ' Dropping the space from the character class means a variable token never contains
        ' spaces, so a b gives two tokens.
        sVar = sVar.Replace(" ", "")

        math = ""

        Try

            ' A blank input returns an empty string, but only after the Shared patterns have been
            ' rebuilt.
            If s Is Nothing OrElse Trim(s) = "" Then
                Return ""
            End If

            bMissingOp = bMissingOperators

            ' At each position the alternatives are tried in this order: a run of letters is taken
            ' by sVar first, then an &...; entity, ¡, ^, an <mtext> element, a number, and last an
            ' operator.
            TotalTokenRegex = New Regex(sVar & "|" &
                "&[^;]+;|¡|\^|" &
                text & "|" &
                sNum & "|" &
                OperatorPattern)


            If s.EndsWith(vbCrLf) Then
                s = s.Substring(0, s.Length - 2) 'allow ending line with newline
            End If

            ' Dropping carriage returns leaves each line break as a single \n. That becomes ↑, and
            ' at the end a <mspace linebreak='newline' />.
            s = s.Replace(vbCr, "")

            s = Regex.Replace(s, "\n", "↑")

            ' Primes are written as superscripts: f' becomes f^', which Parse turns into <msup>.
            s = s.Replace("'", "^'").Replace("″", "^″").Replace("‴", "^‴")

            ' A function raised to (-1) loses the parentheses, e.g. sin^(-1) becomes sin^-1, so
            ' the exponent reaches Parse as a minus and a number.
            Dim lma = Regex.Matches(s, "(" & sSomeFn & ")\^\(-1\)")
            For Each mt As Match In lma
                s = s.Replace(mt.Value, mt.Groups(1).Value & "^-1")
            Next
            math =
                "<math xmlns='http://www.w3.org/1998/Math/MathML' mode='display'>" & vbCrLf

            Dim mt1 As String = ""
            s = s.Replace("<math>", "").Replace("</math>", "")
            ' Asing a pattern to tables pending revision
            s = Regex.Replace(s, "<\/(mtable|table|mtr|mlabeledtr|tr|mtd|td)>", "⏸·$1⏸")
            ' <mtr> becomes ⏸mtr⏸ and </mtr> becomes ⏸·mtr⏸, so table tags pass the tokeniser as
            ' marks around a tag name rather than as angle brackets.
            s = Regex.Replace(s, "<(mtable|table|mtr|mlabeledtr|tr|mtd|td)>", "⏸$1⏸")

            ' MathML expressions are more complex, and need a special function
            mt1 = EvaluateFromInnerToOuter(s).Replace("¶", "|")

            ' MathML checking tables
            mt1 = Regex.Replace(mt1, "<mo[^>]*>⏸</mo><mo>·</mo><mi>(mtable|table|mtr|mlabeledtr|tr|mtd|td)</mi><mo[^>]*>⏸</mo>", "</$1>")
            ' After conversion a mark pair around a tag name, such as
            ' <mo>⏸</mo><mi>mtr</mi><mo>⏸</mo>, turns back into <mtr>; the line before handles the
            ' closing form that has <mo>·</mo>.
            mt1 = Regex.Replace(mt1, "<mo[^>]*>⏸</mo><mi>(mtable|table|mtr|mlabeledtr|tr|mtd|td)</mi><mo[^>]*>⏸</mo>", "<$1>")
            mt1 = Regex.Replace(mt1, "<mo>\s*<\/mo>", "")
            math = math & mt1 & "</math>" & vbCrLf

            ' The anchored pattern trims leading and trailing whitespace, including the CRLF
            ' appended after </math>.
            math = Regex.Replace(math, "^(\s*)|(\s*)$", "")

            ' A ↑ line mark, bare or inside <mo>, becomes a MathML line break.
            math = Regex.Replace(math, "(<mo>)?↑(<\/mo>)?", "<mspace linebreak='newline' />")

        Catch ex As Exception
            ' Unlike file-reading errors, conversion errors reach the caller, such as the
            ' bracket-count exception thrown in EvaluateFromInnerToOuter.
            Throw
        End Try

        Return math
    End Function

    ''' <summary>
    ''' Remove adjacent pair of parentheses
    ''' </summary>
    ''' <param name="s">A string of a single mathml equation or a multi expression <br></br>
    ''' or some <see cref="XElement"/></param>
    ''' <returns>mathml string with no adjacent pair of parentheses</returns>
    Public Shared Function RemoveAdjacentDoubleLPRP(s As String) As String

        Dim sMod As String

        Dim bChanged As Boolean
        Try
            ' Parentheses are swapped for ♂ and ♀ so that a pair already checked can be turned
            ' back into ( ) and drop out of the search. Example: ((a+b)) becomes ♂♂a+b♀♀. The
            ' inner pair sits inside another pair, so the outer characters are removed, giving
            ' ♂a+b♀. The next scan finds that pair at index 0 and turns it back, and the result is
            ' (a+b).
            sMod = s.Replace("(", "♂").Replace(")", "♀")
            Do
                bChanged = False
                ' Each match is an innermost pair with no ♂ or ♀ inside and at least one
                ' character, so an empty () is never matched and stays.
                Dim m As MatchCollection = Regex.Matches(sMod, "♂[^♂♀]+♀")
                For Each ma As Match In m
                    If ma.Index > 0 AndAlso ma.Index + ma.Length < sMod.Length AndAlso
                    sMod(ma.Index - 1) = "♂" AndAlso sMod(ma.Index + ma.Length) = "♀" Then
                        bChanged = True
                        ' The closing character is removed first, because removing the opening one
                        ' first would shift the closing position by one.
                        sMod = sMod.Remove(ma.Index + ma.Length, 1)
                        sMod = sMod.Remove(ma.Index - 1, 1)
                        Exit For
                    Else
                        ' Turning a pair back into ( ) keeps the length, so the remaining
                        ' match positions stay valid. Removing characters shifts positions,
                        ' hence Exit For and a fresh scan. A turned pair also needs a fresh
                        ' scan, as the pair around it may now be innermost.
                        bChanged = True
                        sMod = sMod.Remove(ma.Index + ma.Length - 1, 1)
                        sMod = sMod.Insert(ma.Index + ma.Length - 1, ")")
                        sMod = sMod.Remove(ma.Index, 1)
                        sMod = sMod.Insert(ma.Index, "(")
                    End If
                Next
            Loop While bChanged
            s = sMod.Replace("♂", "(").Replace("♀", ")")
        Catch ex As Exception
            Throw
        End Try
        Return s
    End Function

    Public Shared Function PreserveText(ByVal s As String, ByRef lstText As List(Of String)) As String

        ' Preserve Text : Used for Preserve Quote mark inside Text

        Dim ind As Integer = s.LastIndexOf("""")
        ' This works from the last quote backwards. Each closing quote is paired with the
        ' quote before it, the text between them is stored in lstText with &, < and >
        ' escaped and spaces as &nbsp;, and the quoted part becomes <mtext>index</mtext>.
        ' Example: x+"a b" gives x+<mtext>0</mtext> and lstText(0) = a&nbsp;b. An unpaired
        ' quote ends in an exception.
        Do While ind > -1
            ' ind2 is the matching opening quote, the last quote before ind. Because pairs are
            ' taken from the end, the last quoted text gets index 0: x+"a"+"b" stores b first and
            ' a second.
            Dim ind2 = s.Substring(0, ind).LastIndexOf("""")
            s = s.Remove(ind, 1)
            ' The name comes from the current list count, so it is the index the text receives on
            ' the next line; EvaluateFromInnerToOuter parses that index to put the text back.
            Dim text As String = getTextName(lstText.Count)
            lstText.Add(s.Substring(ind2 + 1, ind - ind2 - 1).Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace(" ", "&nbsp;"))
            ' With the closing quote already removed, the opening quote and the text are removed,
            ' and the <mtext> placeholder goes in at the opening position.
            s = s.Remove(ind2, ind - ind2)
            s = s.Insert(ind2, "<mtext>" & text & "</mtext>")
            ind = s.LastIndexOf("""")
        Loop


        Return s

    End Function
    ''' <summary>
    ''' Converts a whole prepared string. It reads TotalTokenRegex, the parenthesis chars and
    ''' regexes, sKeepLP and sKeepRP, bPreserveAllLPRP and bMissingOp, all of which ConvertToMathML
    ''' must have set.
    ''' </summary>
    Public Shared Function EvaluateFromInnerToOuter(ByVal s As String) As String
        Dim m As String
        ' Texts taken out of quotes, indexed by the number in each <mtext> placeholder.
        Dim lstText As New List(Of String)


        Try

            ' Quoted text is removed first, so brackets and operators inside quotes are never
            ' parsed.
            s = PreserveText(s, lstText)

            If bPreserveAllLPRP Then
                ' With every pair preserved, all parentheses become ⸨ ⸩. With the default kept
                ' characters these are then found as groups of the kept kind, and at the end they
                ' are wrapped in <mo> and shown as ( and ).
                s = s.Replace("(", "⸨").Replace(")", "⸩")
            End If

            ' lstInsideLPRP(k) holds the MathML of the k-th evaluated group, whose text in s is
            ' replaced by the name built from k.
            Dim lstInsideLPRP As New List(Of String)

            s = Regex.Replace(s, "^(\s*)|(\s*)$", "")

            'INSERT LPRP in special cases: (a-1)^n -> ((a-1))^n
            Dim Matches As MatchCollection = Regex.Matches(s, "(" &
                sSomeFn.Replace("sqrt|", "") &
                ")\^\(?-1\)?")
            For i As Integer = Matches.Count - 1 To 0 Step -1
                Dim mc As Match = Matches(i)
                Dim lr As Integer = mc.Index + mc.Length - 1
                If s(lr) = "(" Then
                    Dim iC1 As Integer = 1
                    Dim iC2 As Integer = 0
                    Do
                        lr = lr + 1
                        If s(lr) = "(" Then iC1 = iC1 + 1
                        If s(lr) = ")" Then iC2 = iC2 + 1
                    Loop Until iC1 = iC2
                    s = s.Insert(lr + 1, "◙")
                    s = s.Insert(mc.Index + mc.Length, "◙")
                End If
            Next
            ' The remaining plain parentheses become ♂ ♀, the pair that the group search below
            ' gives precedence to.
            s = s.Replace("(", "♂").Replace(")", "♀")


            s = Regex.Replace(s, """""", "")
            Dim mc1 As Match = Regex.Match(s, """""")
            Do While mc1.Success
                s = s.Replace("""""", "")
                mc1 = Regex.Match(s, """""")
            Loop

            ' The group tokeniser adds single tokens for the bracket marks ◙, ♂ and ♀, the stretch
            ' marks ⇈ and ↓, \r, and the kept characters.
            Dim rec As New Regex(TotalTokenRegex.ToString & "|◙|♂|♀|\r|⇈|↓|" & sKeepLP & "|" & sKeepRP)
            If sKeepLP = "(" Then
                rec = New Regex(TotalTokenRegex.ToString & "|◙|♂|♀|\r|⇈|↓")
            End If

            Dim mc2 As Match
            ' Each pass evaluates one innermost group and replaces it by its name until no group
            ' is left; the last pass converts what remains of s.
            Do
                mc1 = Nothing
                ' Every bracket kind is tried, skipping (, since plain parentheses are now ♂ ♀ and
                ' the inserted names carry (. The index one past the end reads the appended ♂ ♀. A
                ' later success overwrites mc1, so ♂ ♀ win over the kept pair, which wins over •
                ' ◘, {, [ and ☼ in turn.
                For cS As Integer = 0 To LeftParenthesisChars.Length
                    If Not cS >= LeftParenthesisChars.Length AndAlso LeftParenthesisChars(cS) = "(" Then
                        Continue For
                    End If

                    Dim LP As String = Regex.Escape((LeftParenthesisChars & "♂")(cS))
                    Dim RP As String = Regex.Escape((RightParenthesisChars & "♀")(cS))

                    ' Finds a pair of one kind with no bracket of that same kind inside, with an
                    ' optional ‼ or ! in front; in ♂a+♂b♀♀ it finds ♂b♀.
                    mc2 = Regex.Match(s, "[‼!]?" & LP & "[^" & LP & RP & "]+" & RP)
                    If mc2.Success Then
                        ' A group right after ‼ or ! is stretched to the next ▒, so the whole
                        ' construct ending in ▒ is evaluated in one piece.
                        If "‼!".IndexOf(mc2.Value(0)) > -1 Then
                            mc2 = Regex.Match(s, "[‼!]?" & LP & "[^" & LP & RP & "]+" & RP &
                                          "[^▒]*▒")
                        End If
                        mc1 = mc2
                    End If
                Next

                Dim ml As MatchCollection = Nothing
                Dim a2 As String = ""
                Dim bSupInFrac As Boolean = False
                If (mc1 IsNot Nothing) AndAlso (mc1.Length <> 0) Then
                    a2 = mc1.Value

                    ml = rec.Matches(a2.Replace("•", "☼").Replace("◘", "►"))
                    ' bSupInFrac records that the group is directly followed by ^ and is not a
                    ' subscript, so it is the base of a power.
                    bSupInFrac = (mc1.Index + mc1.Length) < s.Length AndAlso
                        s(mc1.Index + mc1.Length) = "^" AndAlso (mc1.Index = 0 OrElse s(mc1.Index - 1) <> "_")
                Else
                    ml = rec.Matches(s & " ")
                    a2 = s
                End If

                ' The tokens are copied into an array because Evaluate inserts implied operators
                ' into it.
                Dim mc0 As Match() = New Match(ml.Count - 1) {}
                ml.CopyTo(mc0, 0)

                ' A fresh parser per group, so its position, depth and output all start empty.
                Dim cs1 As New ParseStringToML()
                m = cs1.Evaluate(mc0, bMissingOp)

                ' Closers minus openers must be the same in the group text and in its MathML; | is
                ' counted on both sides, so it cancels. Example: a2 = [x] gives 1 − 1 = 0, so the
                ' output must balance too. Otherwise the conversion stops with an exception that
                ' ConvertToMathML passes on.
                Dim z = Regex.Matches(a2, "([\)\]⸩}\|])").Count
                Dim x = Regex.Matches(a2, "([\(\[⸨{\|])").Count
                m = Regex.Replace(m, "(<mo> </mo>\s*)$", "")

                Dim v = Regex.Matches(m, "([\)\]⸩}\|])").Count
                Dim w = Regex.Matches(m, "([\(\[⸨{\|])").Count


                If z - x <> v - w Then
                    Trace.WriteLine($"error {z} {v} {x} {w}")
                    Throw New Exception("Error in parentheses or brackets.")
                End If

                ' RemoveParentheses tidies the output and appends it to lstInsideLPRP, so the last
                ' entry is this group.
                m = RemoveParentheses(m, lstInsideLPRP)

                If bSupInFrac AndAlso a2.StartsWith("♂") AndAlso Regex.IsMatch(m, "<mo>[^\^]") Then
                    ' A power base in parentheses containing an operator other than ^ is
                    ' wrapped in ♦ ♣ in the stored group text; these are turned into ⸨ and ⸩
                    ' further down, so they come out as <mo>( and <mo>). Other brackets and
                    ' kept parentheses are still in m.
                    lstInsideLPRP(lstInsideLPRP.Count - 1) = "♦" &
                        m & "♣"
                End If

                ' No group was found, so m is the conversion of the whole rest and becomes the
                ' result.
                If mc1 Is Nothing OrElse mc1.Length = 0 Then
                    s = m
                    Exit Do
                End If

                ' Replace swaps every identical copy of the group at once, so repeated groups such
                ' as (x+1)(x+1) share one stored entry. The name is wrapped in ( ), e.g.
                ' (1000010), which later groups tokenise as a parenthesised number.
                s = s.Replace(mc1.Value, getAnAlternateName(lstInsideLPRP.Count - 1, True))
            Loop

            ' Names are expanded from the last group back to the first. An outer group was stored
            ' after its inner groups and holds their names, so expanding it first exposes those
            ' names for the later passes. Example: in (a+(b)), b is stored as 0 and a+… as 1;
            ' <mn>1000011</mn> is expanded first, then the 1000010 inside it.
            For cT As Integer = lstInsideLPRP.Count - 1 To 0 Step -1
                ' The name may come out as <mn> or <mo>, so both are matched.
                Dim one As String = "<m[no]>" & getAnAlternateName(cT, False) & "</m[no]>"
                Dim two As String = lstInsideLPRP(cT)
                s = Regex.Replace(s, one, "<mrow>" & two & "</mrow>")
            Next cT

            ' A number alone in plain parentheses loses them, e.g. (<mn>2</mn>) becomes
            ' <mn>2</mn>; the search restarts after each change.
            mc1 = Regex.Match(s, "(\(<mn>)(.*)?(<\/mn>\))")
            Do While mc1.Success
                Dim l = "<mn>" & mc1.Groups(2).Value & "</mn>"
                s = s.Replace(mc1.Value, l)
                mc1 = Regex.Match(s, "(\(<mn>)(.*)?(<\/mn>\))")
            Loop

            ' Every plain parenthesis still present is deleted here, including those around names;
            ' parentheses that are still to be shown are at this point ⸨ ⸩ or ♦ ♣.
            s = Regex.Replace(s, "[()]", "").Replace("<moveraccent", "<mover accent")
            ' ☼ and ► lose their <mo> wrapper. Like • ◘ ♂ ♀, they are then turned into ( ) and
            ' deleted below.
            s = Regex.Replace(s, "<mo>(☼|►)<\/mo>", "$1")
            ' ♦ ♣ from the power-base case become kept parentheses, which are shown as ( ) at the
            ' end.
            s = Regex.Replace(s, "♦", "⸨")
            s = Regex.Replace(s, "♣", "⸩")


            '2023, 23 January. Problem: some functions applied, operator ApplyFunction misappears in conjunction with some versions of sqrt
            Matches = Regex.Matches(s, "(" & sSomeFn.Replace("sqrt|", "") & ")")
            ' Walking the matches backwards keeps the earlier indices valid while text behind them
            ' is removed.
            For i As Integer = Matches.Count - 1 To 0 Step -1
                Dim mc As Match = Matches(i)
                Dim lr As Integer = mc.Index + mc.Length
                If lr < s.Length Then
                    Dim re As New Regex("^(<\/mo><mo>\*<\/mo>)")
                    mc2 = re.Match(s.Substring(mc.Index + mc.Length))
                    If mc2.Success Then
                        ' The anchor makes mc2.Index 0. The first five characters, </mo>, stay,
                        ' and the <mo>*</mo> after a function name goes:
                        ' <mo>sin</mo><mo>*</mo><mi>x</mi> becomes <mo>sin</mo><mi>x</mi>.
                        s = s.Remove(mc.Index + mc.Length + mc2.Index + 5, mc2.Length - 5)
                    End If
                End If
            Next

            ' The bracket marks of all kinds become ( ) and are deleted, so these groups leave no
            ' visible brackets, while [ ] { } | and ⸨ ⸩ stay.
            s = Regex.Replace(s, "☼|•|♂", "(")
            s = Regex.Replace(s, "►|◘|♀", ")")
            s = Regex.Replace(s, "[()]", "")

            Dim b As Boolean = False
            Dim reMsqrt As String = "<msqrt[^>]*>LP((?:(?!<\/?msqrt\b[^>]*>).)*?)RP<\/msqrt>"

            Do
                b = False
                Dim sLP = "("
                Dim sRP = ")"
                For cs As Integer = 0 To sLP.Length - 1
                    Dim i = sLP(cs)
                    Dim e = sRP(cs)
                    Dim LP As String = Regex.Escape(i)
                    Dim RP As String = Regex.Escape(e)
                    Dim ml As MatchCollection = Regex.Matches(s, reMsqrt.Replace("LP", LP).Replace("RP", RP))
                    For Each mc As Match In ml
                        s = s.Replace(mc.Value, "<msqrt>" & mc.Groups(1).Value & "</msqrt>")
                        b = True
                    Next 'begin again to check
                Next
            Loop While b
            ' A stretch mark in front of a bare closer or bar sets its stretchy attribute: ⇈)
            ' becomes <mo stretchy='true'>)</mo>, and ↓) gives the same with false.
            s = Regex.Replace(s, "(?!<mo>)⇈([\)\]⸩}\|])(?!<\/mo>)", "<mo stretchy='true'>$1</mo>")
            s = Regex.Replace(s, "(?!<mo>)↓([\)\]⸩}\|])(?!<\/mo>)", "<mo stretchy='false'>$1</mo>")

            ' The same applies when the closer is already wrapped in <mo>.
            s = Regex.Replace(s, "⇈<mo>([\)\]⸩}\|])<\/mo>", "<mo stretchy='true'>$1</mo>")
            ' in cases like {x|x˂5and x>0}   
            s = Regex.Replace(s, "(?!<mo>)([\(\[⸨{\|])⇈(?!<\/mo>)", "<mo stretchy='true'>$1</mo>")
            ' For an opener the mark follows it: (↓ becomes a non-stretchy <mo>(, like (⇈ on the
            ' line before with true.
            s = Regex.Replace(s, "(?!<mo>)([\(\[⸨{\|])↓(?!<\/mo>)", "<mo stretchy='false'>$1</mo>")

            ' for parentheses that keep when no math operator
            s = Regex.Replace(s, "(?!<mo[^>]*>)([\)\]⸩}\|])(?!<\/mo>)", "<mo>$1</mo>")
            ' Every remaining bare bracket or bar gets its own <mo>. One already followed by </mo>
            ' fails the trailing lookahead, so wrapped brackets are not wrapped twice.
            s = Regex.Replace(s, "(?!<mo[^>]*>)([\(\[⸨{\|])(?!<\/mo>)", "<mo>$1</mo>")
            ' ⸨ ⸩ are shown as ( ) only now, after they have been wrapped.
            s = s.Replace("⸩", ")").Replace("⸨", "(")

            s = s.Replace("<mo>↑</mo>", "<mspace linebreak='newline' />")

            ' Each <mtext>N</mtext> placeholder gets lstText(N) back; going from the last match
            ' keeps the earlier match indices valid while lengths change.
            Matches = Regex.Matches(s, "<mtext[^>]*>(\d+)<\/mtext>")
            For i As Integer = Matches.Count - 1 To 0 Step -1
                Dim mc As Match = Matches(i)
                Dim n As Integer
                If Integer.TryParse(mc.Groups(1).Value, n) Then
                    s = s.Remove(mc.Groups(1).Index, mc.Groups(1).Length)
                    s = s.Insert(mc.Groups(1).Index, lstText(n))
                End If
            Next

            'remove duplicate <mo></mo>
            s = Regex.Replace(s, "<mo><mo", "<mo")
            ' A doubled <mo> wrapper collapses to one, and empty <mo> elements go.
            s = Regex.Replace(s, "\/mo><\/mo>", "/mo>")
            s = Regex.Replace(s, "<mo>\s*<\/mo>", "")
            'remove ↓
            s = Regex.Replace(s, "↓", "")
        Catch ex As Exception
            Throw
        End Try

        Return s

    End Function

    ''' <summary>
    ''' Group name for index i: i + altValue as text, e.g. 2 gives 1000012. With AddOperators the
    ''' name is wrapped in ( ) for insertion into s; the bare form is what the expansion looks for
    ''' inside &lt;mn&gt; or &lt;mo&gt;.
    ''' </summary>
    Public Shared Function getAnAlternateName(ByVal i As Integer, Optional AddOperators As Boolean = True) As String

        Dim alt = (i + altValue).ToString

        If AddOperators Then alt = "(" & alt & ")"

        Return alt
    End Function

    ''' <summary>
    ''' Name for the i-th preserved text: the plain index, which PreserveText puts in &lt;mtext&gt;
    ''' and EvaluateFromInnerToOuter parses back as the list index.
    ''' </summary>
    Public Shared Function getTextName(ByVal i As Integer) As String
        Return i.ToString
    End Function


    ''' <summary>
    ''' Simplifies the MathML of one group, appends the result to lstInsideLPRP and returns that
    ''' same string; an exception inside is swallowed.
    ''' </summary>
    Public Shared Function RemoveParentheses(s1 As String, ByRef lstInsideLPRP As List(Of String)) As String


        ' Matches an innermost element of one tag, whose content holds no opening or closing tag
        ' of the same name. The tag name is swapped into the pattern for each entry of ltag.
        Dim sRegex As String = "(<mrow[^>]*>((?:(?!<\/?mrow\b[^>]*>).)*?)<\/mrow>)"

        Try

            Dim ltag() As String = {"msub", "mrow", "msqrt", "mfenced", "msup", "mfrac"}

            For ct As Integer = 0 To ltag.Length - 1

                Dim mc2 As MatchCollection = Regex.Matches(s1, sRegex.Replace("mrow", ltag(ct)))

                For Each mc As Match In mc2
                    Dim gp = mc
                    Do While gp.Success
                        ' An mrow is reduced only when its content has exactly two '<', i.e. one
                        ' element such as <mi>x</mi> or (<mi>x</mi>); anything larger keeps its
                        ' mrow.
                        If ltag(ct) = "mrow" AndAlso Regex.Matches(gp.Groups(2).Value, "<").Count <> 2 Then
                            Exit Do
                        End If

                        Dim s11 As String = gp.Groups(2).Value
                        If ltag(ct) = "mrow" Then
                            Dim mnMath = Regex.Match(s11, "<mn>((?:(?!<\/?mn>).)*)</mn>")
                            Dim i As Double
                            ' An mrow around a group name, an <mn> from altValue to altValue +
                            ' 999, is left as it is.
                            If mnMath.Success AndAlso Double.TryParse(mnMath.Groups(1).Value, i) AndAlso i >= altValue AndAlso i < altValue + 1000 Then
                                Exit Do
                            End If
                        End If

                        If Not Regex.IsMatch(ltag(ct), "msup|mfrac|msub") Then
                            ' Exclude sup, frac or subs
                            Dim mc5 As Match = Regex.Match(s11, "^(\(|•)([^()•◘]+)(\)|◘)$")
                            If mc5.Success Then
                                Do While mc5.Success
                                    s11 = mc5.Groups(2).Value
                                    mc5 = Regex.Match(s11, "^(\(|•)([^()•◘]+)(\)|◘)$")
                                Loop
                                If s11 = gp.Groups(1).Value Then Exit For ' for case '(x)'
                                If ltag(ct) = "msqrt" Then
                                    If s11.StartsWith("♂") AndAlso s11.EndsWith("♀") Then
                                        s11 = s11.Substring(1, s11.Length - 2)
                                    End If
                                    ' For msqrt a ♂ ♀ pair is dropped as well and the element
                                    ' rebuilt, so <msqrt>(<mi>x</mi>)</msqrt> becomes
                                    ' <msqrt><mi>x</mi></msqrt>.
                                    s1 = s1.Replace(gp.Value, "<msqrt>" & s11 & "</msqrt>")
                                    Exit Do
                                Else
                                    ' Other tags are replaced whole by the unwrapped content, so
                                    ' <mrow>(<mi>x</mi>)</mrow> becomes <mi>x</mi>.
                                    s1 = s1.Replace(gp.Groups(1).Value, s11)
                                End If
                            Else
                                Exit For
                            End If
                        Else  ' sup, frac or subs
                            ' A script or fraction with exactly two <mrow> parts has each part
                            ' unwrapped. The mrow is put back only on a part that is more than one
                            ' element or holds a bracket. Example:
                            ' <msup><mrow><mi>x</mi></mrow><mrow><mn>2</mn></mrow></msup> becomes
                            ' <msup><mi>x</mi><mn>2</mn></msup>.
                            Dim q() As String = Split(s11, "</mrow><mrow>")
                            If q.Length = 2 Then
                                For i As Integer = 0 To 1
                                    q(i) = Replace(q(i), "<mrow>", "")
                                    q(i) = Replace(q(i), "</mrow>", "")
                                    If q(i) IsNot Nothing AndAlso (
                                        Regex.Matches(q(i), "<").Count <> 2 OrElse
                                        Regex.IsMatch(q(i), "[⸨⸩\(\){}]")) Then
                                        q(i) = "<mrow>" & q(i) & "</mrow>"
                                    End If
                                Next
                                ' Only the first element of this tag is handled; Exit For moves on
                                ' to the next tag.
                                s1 = Replace(s1, s11, Join(q, ""))
                                Exit For
                            Else
                                Exit For
                            End If
                        End If
                        ' After a change the search restarts on the new string, since the
                        ' replacement shifted positions.
                        gp = Regex.Match(s1, sRegex.Replace("mrow", ltag(ct)))
                    Loop
                Next
            Next

            lstInsideLPRP.Add(s1)

        Catch ex As Exception
            'intencionadamente vacío
        End Try

        Return s1
    End Function

    ''' <summary>
    ''' Replaces parentheses judged redundant in a MathML string with spaces, so every position
    ''' stays where it was. A mask copy keeps only the parenthesis characters. The innermost pair in
    ''' the mask is taken, its surroundings in s are examined, and the pair is blanked in s when
    ''' redundant.
    ''' </summary>
    Public Shared Function RemoveExtraLPRP(s As String) As String

        ' Positions of parentheses found inside <mtext>; they are blanked in the mask and written
        ' back at the end.
        Dim lParI As New List(Of Integer)
        Dim lParF As New List(Of Integer)


        Dim sb As New StringBuilder(s)

        Dim reFn As New Regex(sSomeFn)

        Dim chLP As Char = "("
        Dim chRP As Char = ")"

        ' Build lParI and lParF
        Dim bTextOpen As Boolean = False

        ' Builds the mask: every other character becomes a space, and parentheses inside text
        ' elements are recorded and blanked too. bTextOpen flips at each start of <mtext or
        ' </mtext.
        For i As Integer = 0 To sb.Length - 1

            If sb(i) <> chLP AndAlso sb(i) <> chRP Then

                If i + 7 < sb.Length AndAlso (sb.ToString.Substring(i, 6) = "<mtext" Or
                sb.ToString.Substring(i, 7) = "</mtext") Then
                    bTextOpen = Not bTextOpen
                End If

                sb(i) = " "c
            Else
                If bTextOpen Then
                    If sb(i) = "("c Then
                        lParI.Add(i)
                    Else
                        lParF.Add(i)
                    End If
                    sb(i) = " "c
                End If
            End If
        Next

        Dim m = sb.ToString

        Do

            ' An innermost pair of the mask. Because the mask and s have the same length, mc.Index
            ' and mc.Length locate the same pair in s.
            Dim mc As Match = Regex.Match(m, "\([^()]+\)")
            If mc.Length = 0 Then Exit Do

            ' remove extra-parentheses
            m = m.Remove(mc.Index + mc.Length - 1, 1)
            m = m.Insert(mc.Index + mc.Length - 1, " ")
            m = m.Remove(mc.Index, 1)
            m = m.Insert(mc.Index, " ")

            Dim m6 As String = ""
            If mc.Index > 0 Then
                m6 = m.Substring(0, mc.Index)
            End If
            ' m1 is the text before the pair, m2 the pair itself and m3 the text after it, all
            ' from s; m6 and m4 are the mask before and after.
            Dim m1 As String = s.Substring(0, mc.Index)
            Dim m2 As String = s.Substring(mc.Index, mc.Length)
            Dim m3 As String = s.Substring(mc.Index + mc.Length)
            Dim m4 As String = m.Substring(mc.Index + mc.Length)

            ' When the pair follows a power, only the first <mo> inside that <msup> is kept as
            ' context.
            If m1.EndsWith("</msup>") Then
                m1 = m1.Substring(m1.LastIndexOf("<msup"))
                Dim mc2 = Regex.Match(m1, "<mo>([^<]+<)\/mo>")
                If mc2.Success Then m1 = mc2.Value
            End If

            Dim eq = False
            ' A match that spans an <mfrac>, <msqrt> or <mfenced> does not give a name and marks
            ' the pair as redundant instead.
            Dim mc1 = Regex.Match(m1, "((<mo>((?:(?!<\/?mo>).)*)<\/mo>)[^\/(]+)$")
            ' fn is the operator or function name just before the pair. Further down it is
            ' tested against a list that repeats sSomeFn with &nbsp; added, so a function
            ' added to sSomeFn belongs there too.
            Dim fn As String = ""
            If mc1.Success Then
                If Not Regex.IsMatch(mc1.Value, "<mfrac>|<msqrt>|<mfenced>") Then
                    fn = mc1.Groups(3).Value     ' '=' or some function as sn, cos, tan, ln
                Else
                    eq = True
                End If
            Else
                ' Right after a closing </msqrt> or </mfenced> the pair is kept; a nonzero match
                ' length counts as True.
                If Regex.Match(m1, "(<\/(msqrt|mfenced)>)$").Length Then
                    fn = "keep"
                End If
            End If

            Dim frac As String = ""
            Dim mco As Match = Regex.Match(m2, "<mo>([^<]+)<\/mo>")
            If mco.Success Then
                frac = mco.Groups(1).Value
            End If

            ' A pair that wraps exactly one <mfrac> or one <mrow>, or that wraps a kept pair, is
            ' redundant.
            If Regex.IsMatch(m2, "^(\(<mfrac(?:(?!(<mfrac|<\/mfrac>)).)*<\/mfrac>\))$") Then
                eq = True

            ElseIf Regex.IsMatch(m2, "^(\(<mrow(?:(?!(<mrow|<\/mrow>)).)*<\/mrow>\))$") Then
                eq = True

            ElseIf Regex.IsMatch(m2, "^(<mrow>\((?:(?!(<mrow|<\/mrow>)).)*\)<\/mrow>)$") Then
                eq = True

            ElseIf Regex.IsMatch(m2, "^(\(" & sKeepLP & "(.*)?" & sKeepRP & "\))$") Then
                eq = True
            ElseIf mco.Success AndAlso Regex.IsMatch(m1, "(<msup>(<mrow>)?)$") AndAlso OperatorPattern.IndexOf(frac) > -1 Then
                'keep


            ElseIf fn <> "keep" Then

                ' A pair that alone fills an <mrow> is redundant, so <mrow>(<mi>x</mi>)</mrow>
                ' becomes <mrow> <mi>x</mi> </mrow>.
                If m1.EndsWith("<mrow>") AndAlso m3.StartsWith("</mrow") Then
                    eq = True
                ElseIf fn.Length = 0 OrElse m2(0) <> "(" Then
                    'is equation
                    If Regex.IsMatch(m6, "\($") AndAlso Regex.IsMatch(m4, "^\)") Then
                        eq = True
                    ElseIf fn.Length <> 0 AndAlso fn <> "=" AndAlso
                      Not Regex.IsMatch(fn, "ζ|Γ|∑|∏|∫|log10|log2|log|exp|arcsin|arccos|arctan|arcsec|arccsc|arsech|arcsch|arcoth|acosh|acoth|acsch|asech|asinh|atanh|arcosh|arsinh|artanh|floor|round|norm|conj|coth|csch|sech|acos|acot|acsc|asec|asin|atan|cosh|sign|sinh|sqrt|tanh|abs|cos|cot|csc|exp|log|sec|sin|sqr|tan|ln|re|im|&nbsp;") Then
                        'is equation or expression
                        eq = True
                    ElseIf Regex.IsMatch(m2, "\(<msup>(?:(?!<\/?msup>).)*<\/msup>\)") Then
                        'is equation or expression
                        eq = True
                    ElseIf Regex.IsMatch(m2, "^(\(<mfrac(?:(?!(<mfrac|<\/mfrac>)).)*<\/mfrac>\))$") Then
                        'is no brackets
                    End If
                Else
                    'is probably a function
                End If
            End If
            ' Blanking with spaces keeps s and the mask the same length.
            If eq Then
                s = s.Remove(mc.Index + mc.Length - 1, 1)
                s = s.Insert(mc.Index + mc.Length - 1, " ")
                s = s.Remove(mc.Index, 1)
                s = s.Insert(mc.Index, " ")
            End If
        Loop

        ' ([x+5])
        Dim mcc As MatchCollection = Regex.Matches(s, "\((\[[^{}]+\])\)")
        ' Parentheses directly around a bracket group without braces go, e.g. ([x+5]) becomes
        ' [x+5].
        For Each mc As Match In mcc

            s = s.Replace(mc.Value, mc.Groups(1).Value)
        Next

        ' The parentheses recorded inside text elements are written back at their stored
        ' positions.
        sb = New StringBuilder(s)
        For i As Integer = 0 To lParI.Count - 1
            sb(lParI(i)) = "("c
        Next
        For i As Integer = 0 To lParF.Count - 1
            sb(lParF(i)) = ")"c
        Next
        s = sb.ToString

        Return s

    End Function


    ''' <summary>
    ''' Turns one array of tokens into MathML. The instance fields hold the parse state: mc the
    ''' tokens, iC the index of the next token to read, m the token fetched last, sOperand the
    ''' output so far and level the depth of nested parentheses. Parse, Token and
    ''' Get_Tag_And_Advance all move iC forward. Scripts and fractions insert their opening tags
    ''' back into sOperand at positions found by get_StartingTagBackwards.
    ''' </summary>
    Private Class ParseStringToML

        Dim mc As Match()
        Dim m As Match
        Dim sOperand As String
        Dim iC As Integer
        Dim level As Integer
        ''' <summary>
        ''' Matches sqrt and sqr anywhere in a token; Get_Tag_And_Advance turns such a token into
        ''' the operator sqrt for Parse.
        ''' </summary>
        Dim sSqrt As String = "(?<sqrt>sqrt|sqr)"

        Public Function Evaluate(ByVal mc1 As Match(), ByVal InsMissingOperators As Boolean) As String

            Dim sMathML As String = ""

            Try

                mc = mc1

                ' A prime read as an operator is turned into a variable token. Implied * is
                ' inserted only when InsMissingOperators is True; EvaluateFromInnerToOuter
                ' passes the caller's missing-operators option.
                For i As Integer = 0 To mc.Length - 1

                    If Regex.IsMatch(mc(i).Groups("op").Value, "['″‴]") Then
                        mc(i) = Regex.Match(mc(i).Groups("op").Value, "(?<var>.*)")
                    End If
                    If i < mc.Length - 1 Then

                        ' A number next to a variable, in either order, gets a *: 2x becomes 2 *
                        ' x.
                        If (mc(i).Groups("num").Success AndAlso mc(i + 1).Groups("var").Success) OrElse
                            (mc(i).Groups("var").Success AndAlso mc(i + 1).Groups("num").Success) Then

                            If InsMissingOperators Then InsertOperator("*", i)


                        ElseIf (mc(i).Value = ")" AndAlso mc(i + 1).Groups("var").Success) OrElse
                            (mc(i).Value = ")" AndAlso mc(i + 1).Groups("num").Success) Then

                            ' After ) a variable or number also gets a *, as in (a)b, except for
                            ' an &emsp; space token.
                            If Not Regex.IsMatch(mc(i + 1).Value, "&emsp;") Then
                                If InsMissingOperators Then InsertOperator("*", i)
                            End If

                        ElseIf (mc(i).Value = ")" AndAlso Regex.IsMatch(mc(i + 1).Value, "∏|∑|∫|Γ")) Then

                            If InsMissingOperators Then InsertOperator("*", i)

                        ElseIf (mc(i).Groups("num").Success AndAlso mc(i + 1).Groups("prime").Success) OrElse
                        (mc(i).Groups("var").Success AndAlso mc(i + 1).Groups("prime").Success) Then
                            InsertOperator("^", i)
                        End If

                    End If
                Next

                sOperand = ""
                iC = 0
                level = 0
                ' m is the first token and iC is 0, so the first Token call reads this same token
                ' again as its operand.
                m = mc(0)

                sMathML = Parse()

                ' ← is the end-of-tokens sentinel. A raw > or < left between tags is written
                ' as an <mo> entity: </mi>><mi> becomes </mi><mo>&gt;</mo><mi>.
                sMathML = sMathML.Replace("←", "")
                sMathML = Regex.Replace(sMathML, ">\s*>", "><mo>&gt;</mo>")
                sMathML = Regex.Replace(sMathML, "\<\s*\<", "<mo>&lt;</mo><")

            Catch ex As Exception
                'intencionadamente vacío
            End Try

            Return sMathML

        End Function

        ''' <summary>
        ''' Reads tokens up to the end, or inside parentheses up to a closer, and appends MathML to
        ''' sOperand. With doReturn it stops after one script or fraction, or before =, which is how
        ''' the fraction case reads one part. Scripts and fractions wrap what is already in sOperand
        ''' by inserting the opening tag at the start of the last operand.
        ''' </summary>
        Public Function Parse(Optional ByVal doReturn As Boolean = False) As String

            Static lst As New List(Of String)

            Try
                While iC < mc.Length

                    ' A closer ends this level and is left in m for Token, which appends it. At
                    ' level 0 a stray closer is handled as an ordinary token unless all tokens are
                    ' used.
                    If RightParenthesisRegex.IsMatch(m.Value) AndAlso (level <> 0 OrElse iC >= mc.Length) Then
                        Exit While

                    End If

                    Select Case m.Value
                        Case "="
                            If doReturn Then
                                Exit While
                            Else
                                Token()
                                Continue While
                            End If

                        Case "{", "["
                            ' An opening [ or { is written as plain text; EvaluateFromInnerToOuter
                            ' later wraps it in <mo>.
                            sOperand = sOperand & m.Value
                            Dim i0 As Integer = iC
                            If iC = 0 Then iC = iC + 1

                            'loop while m.value is "{" or "["
                            Do While Regex.IsMatch(Get_Tag_And_Advance(False), "[\[{⸨]")
                                iC = iC + 1
                            Loop

                            If i0 = iC Then
                                Get_Tag_And_Advance()
                            End If

                            Continue While

                        ' A stretch mark already sits in sOperand as a character. A closing
                        ' bracket or another mark right after it is consumed here, and
                        ' EvaluateFromInnerToOuter later turns each mark-and-bracket pair into a
                        ' stretchy or non-stretchy <mo>.
                        Case "↓", "⇈"
                            Dim a As String = Get_Tag_And_Advance(False)
                            If iC < mc.Length AndAlso Regex.IsMatch(a, "[}\]⸩]") Then
                                Get_Tag_And_Advance()
                            ElseIf a = "↓" OrElse a = "⇈" Then

                                Get_Tag_And_Advance()
                            End If
                            Continue While

                        Case "_", "^" 'subsup
                            Dim str As String = m.Value
                            ' i is where the base starts in sOperand. For
                            ' <mi>a</mi><mo>+</mo><mi>b</mi> it is the start of <mi>b</mi>; for an
                            ' operand ending in a closer it is the matching opener.
                            Dim i As Integer = get_StartingTagBackwards()
                            If Regex.IsMatch(sOperand.Substring(i), "^(<mtext[^>]*>((?:(?!<mtext|<\/mtext>).)*)<\/mtext>)") Then

                                ' When the base is an <mtext>, the text stays outside, and an
                                ' <msub> or <msup> with an empty <mi> base is appended after it to
                                ' carry the script.
                                sOperand += IIf(str = "_", "<msub>", "<msup>") & "<mi></mi>"

                                Token(False)
                                Dim ai As Integer = sOperand.Length
                                If sOperand.EndsWith("</mtext>") Then
                                    ai = sOperand.LastIndexOf("<mtext")
                                End If
                                sOperand = sOperand.Insert(ai, IIf(str = "_", "</msub>", "</msup>"))
                                Continue While

                            End If
                            ' Example x^2: <mi>x</mi> becomes <msup><mrow><mi>x</mi></mrow><mrow>,
                            ' Token(False) adds <mn>2</mn>, and </mrow></msup> closes it.
                            ' RemoveParentheses later drops the one-element mrows.
                            sOperand = sOperand.Insert(i, IIf(str = "_", "<msub>", "<msup>") & "<mrow>")

                            sOperand += "</mrow><mrow>"
                            Dim i_0 As Integer = sOperand.Length
                            Dim ip As Integer = sOperand.Length
                            Token(False)

                            ' An exponent that so far ends in a minus, optionally followed by 1 or
                            ' a closer, as in x^-1, takes a second Token call, so the operand
                            ' after the minus joins the exponent.
                            If Regex.IsMatch(sOperand, "(<mo>-<\/mo>(<mn>1<\/mn>)?\)?)$") Then
                                If Regex.IsMatch(m.Value, LeftParenthesisRegex.ToString) Then
                                    iC = iC - 1
                                    i = IIf(sOperand.EndsWith("</mo>"), sOperand.LastIndexOf("<mo>"), sOperand.Length)

                                    Dim mc1 As MatchCollection = RightParenthesisRegex.Matches(str)

                                    Dim m2 As Match = Regex.Match(sOperand(i_0), LeftParenthesisRegex.ToString)
                                    If m2.Success Then
                                        Dim i2 = LeftParenthesisChars.IndexOf(m2.Value)
                                        For cs As Integer = mc1.Count - 1 To 0 Step -1
                                            If mc1(cs).Value = RightParenthesisChars(i2) Then
                                                i = mc1(cs).Index
                                                Exit For
                                            End If
                                        Next

                                    End If
                                Else
                                    ip = -1
                                End If
                                Token(False)
                            Else
                                ip = -1
                            End If

                            ' When the exponent does not start with an operator, a trailing <mo>
                            ' is left outside the script, and an exponent starting with ( or • is
                            ' closed after its last ) or ◘.
                            i = sOperand.Length
                            If ip = -1 AndAlso Not sOperand.Substring(i).StartsWith("<mo") AndAlso Not sOperand.Substring(i_0).StartsWith("<mo") Then
                                i = IIf(sOperand.EndsWith("</mo>"), sOperand.LastIndexOf("<mo>"), sOperand.Length)

                                If i_0 < sOperand.Length Then
                                    If sOperand(i_0) = "(" Then i = sOperand.LastIndexOf(")") + 1
                                    If sOperand(i_0) = "•" Then i = sOperand.LastIndexOf("◘") + 1
                                End If
                            End If

                            sOperand = sOperand.Insert(i, "</mrow>" & IIf(str = "_", "</msub>", "</msup>"))
                            If doReturn Then
                                Exit While
                            End If
                        Case "/"

                            If "↓⇈".IndexOf(mc(iC - 1).Value) > -1 Then
                                sOperand = sOperand.Substring(0, sOperand.Length - 1) & "<mo stretchy='false'>/</mo>"
                                Get_Tag_And_Advance()
                                Get_Tag_And_Advance(False)
                                Continue While
                            End If

                            ' The numerator is the last operand in sOperand, found the same way as
                            ' a script base.
                            Dim i As Integer = get_StartingTagBackwards()

                            sOperand = sOperand.Insert(i, "<mfrac><mrow>")

                            sOperand += "</mrow><mrow>"

                            Do While iC < mc.Length AndAlso Regex.IsMatch(mc(iC).Value, "[_^]")
                                Get_Tag_And_Advance()
                                Parse(True)
                            Loop

                            Token(False)

                            ' Scripts right after the denominator are applied by Parse(True)
                            ' before the fraction closes, so a/b^2 puts b^2 in the denominator.
                            Do While iC < mc.Length AndAlso Regex.IsMatch(mc(iC).Value, "[_^]")
                                Get_Tag_And_Advance()
                                Parse(True)
                            Loop

                            Dim i_0 As Integer = i

                            ' A trailing <mo> that is not a closer is taken back out and iC
                            ' stepped back, so that token is read again after the fraction.
                            If sOperand.EndsWith("</mo>") AndAlso Not Regex.IsMatch(m.Value, RightParenthesisRegex.ToString) Then
                                i = sOperand.LastIndexOf("<mo>")
                                sOperand = sOperand.Remove(i)
                                iC = iC - 1
                            End If

                            ' Closers at the end that have no opener inside the fraction belong to
                            ' an enclosing group and stay outside </mfrac>.
                            Dim iLP = Regex.Matches(sOperand.Substring(i_0), "[\[{\(⸨]").Count
                            Dim iRP = Regex.Matches(sOperand.Substring(i_0), "[\]}\)⸩]").Count
                            i = sOperand.Length
                            Do While iLP < iRP AndAlso "]})⸩)".IndexOf(sOperand(i - 1)) > -1
                                iRP = iRP - 1
                                i = i - 1
                            Loop

                            sOperand = sOperand.Insert(i, "</mrow></mfrac>")
                            If doReturn Then
                                Exit While
                            End If


                        ' Get_Tag_And_Advance does not advance past a sqrt token, so iC is moved
                        ' on here before the argument is read.
                        Case "sqrt"
                            sOperand += "<msqrt>"
                            iC = iC + 1
                            Dim i1 As Integer = sOperand.Length
                            Token(False)

                            Dim i As Integer = sOperand.Length

                            ' If the argument holds ( or ⸨, </msqrt> goes right after the matching
                            ' closer, found by counting; otherwise it closes after the argument,
                            ' before a trailing <mo> or stretch mark.
                            Dim m1 As Match = Regex.Match(sOperand.Substring(i1), "[\(⸨]")
                            If m1.Success Then
                                i1 = i1 + m1.Index + 1
                                Dim iC1 As Integer = 1
                                Dim iC2 As Integer = 0
                                For i1 = i1 To sOperand.Length - 1
                                    If Regex.IsMatch(sOperand(i1), "[\(⸨]") Then iC1 = iC1 + 1
                                    If Regex.IsMatch(sOperand(i1), "[\)⸩]") Then iC2 = iC2 + 1
                                    If iC1 = iC2 Then Exit For
                                Next
                                i = i1 + 1

                            Else
                                If sOperand.EndsWith("</mo>") AndAlso m1.Value <> ")" Then
                                    i = sOperand.LastIndexOf("<mo>")
                                    sOperand = sOperand.Remove(i)
                                    ' The trailing operator is taken out and read again after the
                                    ' root.
                                    iC = iC - 1
                                ElseIf sOperand.EndsWith("↓") OrElse sOperand.EndsWith("⇈") Then
                                    i = i - 1
                                End If

                            End If


                            If sOperand.EndsWith("↓") Then
                                i = i - 1
                            End If
                            sOperand = sOperand.Insert(i, "</msqrt>")
                            Continue While


                        ' ¡ builds <munderover> and ‼ builds <msubsup> from the tokens up to ▒.
                        ' The text after ^ is the upper part, the text after _ the lower part, and
                        ' the rest the base; a missing part becomes <mi> </mi>.
                        Case "¡", "‼"
                            Dim str0 As String = m.Value
                            Dim str As String
                            Dim str2 As String
                            Dim str1 As String
                            Dim i As Integer = sOperand.Length

                            If "¡‼".IndexOf(mc(iC).Value) > -1 Then
                                Get_Tag_And_Advance()
                            End If


                            Get_Tag_And_Advance(False)
                            str = m.Value
                            If "↓⇈".IndexOf(m.Value) = -1 Then
                                str = Enclose_In_mo_tag(m.Value)
                            End If
                            str2 = "<mi> </mi>"
                            str1 = "<mi> </mi>"

                            Do While iC < mc.Length
                                iC = iC + 1
                                Dim str3 As String = Get_Tag_And_Advance(False)
                                ' Script marks and ▒ stay bare so that the regexes below can split
                                ' the string on them.
                                str += IIf(Not Regex.IsMatch(str3, "[_^▒]"), Enclose_In_mo_tag(str3), str3)

                                If m.Value = "▒" Then Exit Do
                            Loop

                            ' The upper part is cut off first, so the subscript search only sees
                            ' the base and the lower part. Example: for tokens B _ i ^ n ▒ the
                            ' upper part is n's tag, the lower part i's tag and the base B's tag.
                            Dim mcSup As Match = Regex.Match(str, "\^([^▒])+")
                            If mcSup.Success AndAlso mcSup.Length <> 0 Then
                                str2 = mcSup.Value.Substring(1)
                                str = str.Substring(0, mcSup.Index)
                            End If

                            Dim mc1 As Match = Regex.Match(str, "_[^^▒]+")
                            If mc1.Success AndAlso mc1.Length <> 0 Then
                                str1 = mc1.Value.Substring(1)
                                str = str.Substring(0, mc1.Index)
                            End If

                            If str0 = "¡" Then
                                sOperand = sOperand + "<munderover>" + Add_mrow(str) + Add_mrow(str1)
                                sOperand = sOperand + Add_mrow(str2) + "</munderover>"

                            Else
                                sOperand = sOperand + "<msubsup>" + Add_mrow(str) + Add_mrow(str1)
                                sOperand = sOperand + Add_mrow(str2) + "</msubsup>"

                            End If

                            ' The ▒ itself is consumed here without output.
                            Get_Tag_And_Advance()

                            Continue While

                        Case Else
                            Token()
                    End Select
                End While

            Catch ex As Exception
                'intencionadamente vacío
            End Try

            Return sOperand

        End Function

        Public Function Add_mrow(s As String) As String
            ' A single element such as <mi>x</mi> has four angle brackets. More than five means
            ' several elements, which need an <mrow> to form one argument of <munderover> or
            ' <msubsup>.
            If Regex.Matches(s, "<|>").Count > 5 Then
                Return "<mrow>" & s & "</mrow>"
            Else
                Return s
            End If
        End Function

        ''' <summary>
        ''' Reads one operand into sOperand. A leading ( or ⸨ starts a nested Parse at level + 1
        ''' that stops at the closer, which is then appended, and (a)(b) repeats this for each
        ''' adjacent group. With Exit_When_Op_Found it also reads tokens up to and including the
        ''' next operator; without it, it returns after the operand.
        ''' </summary>
        Public Sub Token(Optional ByVal Exit_When_Op_Found As Boolean = True)

            Static seclose As String = "[\]}⸩)]"

            Try
                Get_Tag_And_Advance()
                Do

                    If iC < mc.Length AndAlso Regex.IsMatch(m.Value, "\(|⸨") Then

                        sOperand += m.Value
                        level += 1
                        Parse()
                        level -= 1

                        ' ← means the tokens ran out before a closer, so nothing is appended.
                        If m.Value <> "←" Then
                            If Regex.IsMatch(m.Value, "[\]}]") Then
                                Get_Tag_And_Advance(False)
                            End If
                            sOperand += m.Value
                        End If
                        Get_Tag_And_Advance()

                        If Regex.IsMatch(m.Value, "\(|⸨") Then
                            Continue Do
                        End If
                    End If

                    If Not Exit_When_Op_Found Then Return

                    Do While iC < mc.Length AndAlso Not m.Groups("op").Success
                        Get_Tag_And_Advance()
                    Loop

                Loop While iC < mc.Length AndAlso Regex.IsMatch(m.Value, "\(|⸨")
            Catch ex As Exception
            End Try

        End Sub

        ''' <summary>
        ''' Fetches mc(iC) into m and returns its MathML; with doAdvance it also moves iC on and
        ''' appends to sOperand. Numbers, variables, functions and plain operators are appended as
        ''' &lt;mn&gt;, &lt;mi&gt; or &lt;mo&gt;, while brackets, ^, _, /, ¡, ‼ and ▒ are not, so
        ''' that Parse and Token can handle them. With doAdvance False the call is a peek, though m
        ''' still changes.
        ''' </summary>
        Public Function Get_Tag_And_Advance(Optional ByVal doAdvance As Boolean = True) As String

            Dim sMathML As String = ""
            Try
                If iC >= mc.Length Then
                    'registro de errores
                Else
                    m = mc(iC)
                    ' A sqrt or sqr token becomes the operator sqrt. Exit Try skips the advancing
                    ' block, so the caller moves iC itself.
                    If Regex.IsMatch(m.Value, sSqrt) Then

                        m = Regex.Match("sqrt", "(?<sqrt>(?<op>.*))", RegexOptions.IgnoreCase)
                        sMathML = "sqrt"
                        Exit Try

                    ElseIf Regex.IsMatch(m.Value, text) Then

                        sMathML = m.Value

                    ElseIf Regex.IsMatch(m.Value, sSomeFn, RegexOptions.IgnoreCase) Then

                        ' A token that contains a function name gets a match without named groups,
                        ' so it falls to the general case and is written as <mo>, e.g.
                        ' <mo>sin</mo>.
                        m = Regex.Match(m.Value, ".*")

                        'Op
                    ElseIf m.Groups("op").Success Then

                        ' A combining accent is inserted five characters before the end of
                        ' sOperand, i.e. in front of a closing tag such as </mi>, so it joins the
                        ' character before it; the next token is then read at once.
                        If Regex.IsMatch(m.Value, "[\u0302-\u0304]") Then ' combining accents
                            ' could be Reversed??? in some languages with right to left environment
                            ' but no in MathType...

                            sOperand = sOperand.Insert(sOperand.Length - 5, m.Value)
                            iC = iC + 1
                            Return Get_Tag_And_Advance(True)
                        ElseIf m.Value = "⏸" Then ' for "<> <> < >" characters
                        ElseIf "[]{}".IndexOf(m.Value) > -1 Then

                            ' With doAdvance, [ ] { } are appended as raw text and the following
                            ' token is read in the same call.
                            If doAdvance Then
                                sOperand = sOperand & m.Value
                                iC = iC + 1
                                Return Get_Tag_And_Advance()
                            End If
                            Return m.Value
                        ElseIf m.Value = "⸩" Then
                            If doAdvance Then
                                sOperand = sOperand & m.Value
                                iC = iC + 1
                                Return Get_Tag_And_Advance()
                            Else
                                Return m.Value
                            End If
                        End If

                    ElseIf m.Value <> "(" AndAlso m.Value <> "☼" Then
                        If m.Groups("var").Success Then

                            Dim c_2 As Integer = -1
                            ' c_2 is the next token read as hex after dropping &, #, x and ;,
                            ' or else the code of its first character. It stays -1 at the last
                            ' token and before a number, whose digits are no character code.
                            If iC < mc.Length - 1 AndAlso Not mc(iC + 1).Groups("num").Success AndAlso
                            Not Integer.TryParse(Regex.Replace(mc(iC + 1).Value, "[&#x;]", ""), Globalization.NumberStyles.HexNumber, New Globalization.CultureInfo("en-US"), c_2) Then
                                c_2 = AscW(mc(iC + 1).Value)
                            End If

                            ' When the next token has code 772 or 8407, the variable is written as
                            ' a <mover> with that accent on top. Both tokens are consumed at once,
                            ' and Exit Try keeps anything else from being appended.
                            If c_2 = 772 Then
                                sMathML = "<mover accent='True'><mi>" & m.Value & "</mi><mo>¯</mo></mover>"
                                sOperand += sMathML
                                iC += 2
                                Exit Try
                            ElseIf c_2 = 8407 Then
                                sMathML = "<mover accent='True'><mi>" & m.Value & "</mi><mo>&#x20D7;</mo></mover>"
                                sOperand += sMathML
                                iC += 2
                                Exit Try
                            End If

                            sMathML = "<mi>" & m.Value & "</mi>"
                        ElseIf m.Groups("num").Success AndAlso doAdvance Then

                            ' A number token containing ^ is split into base and exponent inside
                            ' one <msup>.
                            If m.Value.IndexOf("^") > -1 Then
                                Dim sa = m.Value.Split("^")
                                sMathML = "<msup><mn>" & sa(0) & "</mn><mn>" & sa(1) & "</mn></msup>"
                            Else
                                sMathML &= "<mn>" & m.Value & "</mn>"
                            End If

                        Else
                            If m.Value = "¡" Then
                                m = Regex.Match(m.Value, "(?<op>.)")
                            Else
                                m = Regex.Match(m.Value, "(?<op>.*)")
                            End If

                        End If

                    Else
                        ' ( and ☼ are returned as they are.
                        sMathML = m.Value
                    End If

                    If sMathML = "" Then sMathML = m.Value

                    If doAdvance Then
                        iC = iC + 1

                        ' Stretch marks and <mtext> go into sOperand unchanged; a stretch mark not
                        ' followed by / is passed over and the next token read.
                        If Regex.IsMatch(sMathML, "↓|⇈|<mtext") Then
                            sOperand = sOperand & sMathML

                            If (sMathML = "↓" OrElse sMathML = "⇈") AndAlso mc(iC).Value <> "/" Then
                                Return Get_Tag_And_Advance()
                            Else
                                Exit Try
                            End If
                        End If

                        ' A token is appended when it is a number, has no structural character, or
                        ' starts with a quote, and is not a bracket. Enclose_In_mo_tag leaves
                        ' ready tags such as <mi>x</mi> unchanged and wraps plain text in <mo>.
                        If m.Groups("num").Success OrElse Not Regex.IsMatch(m.Value, "[\/^_()¡‼▒\u0302-\u0304]") OrElse m.Value(0) = """"c Then
                            If Not LeftParenthesisRegex.IsMatch(m.Value) AndAlso Not RightParenthesisRegex.IsMatch(m.Value) Then
                                sOperand = sOperand & Enclose_In_mo_tag(sMathML)
                            End If
                        End If

                    End If

                End If

            Catch ex As Exception
            Finally
                ' Past the last token m becomes the sentinel ←, which Token tests for and Evaluate
                ' strips from the output.
                If iC >= mc.Length Then m = Regex.Match("←", ".")
            End Try

            Return sMathML

        End Function

        ''' <summary>
        ''' Returns where the last operand in sOperand starts, as the insertion point for
        ''' &lt;msup&gt;, &lt;msub&gt; or &lt;mfrac&gt;. An empty sOperand gives 0. Example: for
        ''' &lt;mi&gt;a&lt;/mi&gt;&lt;mo&gt;+&lt;/mo&gt;&lt;mi&gt;b&lt;/mi&gt; the result is the
        ''' index of &lt;mi&gt;b&lt;/mi&gt;.
        ''' </summary>
        Public Function get_StartingTagBackwards() As Integer

            Dim i As Integer
            Try

                i = sOperand.Length
                Dim b As Boolean = False
                ' Ten characters is the length of <mo>!</mo>; after a factorial the operand starts
                ' at the last <mi>, or else the last <mn>.
                If i > 9 AndAlso sOperand.Substring(i - 10) = "<mo>!</mo>" Then
                    b = True
                    i = sOperand.LastIndexOf("<mi>")
                    If i = -1 Then i = sOperand.LastIndexOf("<mn>")
                End If


                If i = 0 Then
                    Exit Try
                End If

                Dim s5 As String = sOperand.Substring(0, i)
                Dim c2 As Char = s5(s5.Length - 1)

                ' Brackets are counted backwards from the closer until openers and closers
                ' balance; running out gives 0.
                If RightParenthesisRegex.IsMatch(c2) Then

                    Dim iLP As Integer = 0
                    Dim iRP As Integer = 0
                    i = s5.Length - 1
                    Do While i >= 0
                        If LeftParenthesisRegex.IsMatch(s5(i)) Then iLP = iLP + 1
                        If RightParenthesisRegex.IsMatch(s5(i)) Then iRP = iRP + 1
                        If iLP = iRP Then Exit Do
                        i = i - 1
                    Loop
                    If i = -1 Then
                        i = 0
                    End If
                    Dim m4 As Match = Regex.Match(s5.Substring(i), "(<\/[^>]+>)$")
                    If m4.Success Then
                        Dim m5 = m4.Value.Remove(1, 1)

                        Dim mc2 = Regex.Matches(s5, m5)
                        If mc2.Count Then
                            i = mc2(mc2.Count - 1).Index
                        End If
                    End If

                Else
                    If Not b Then
                        'check for </...>, like </mrow> or </mtext>
                        Dim m4 As Match = Regex.Match(s5, "(<\/[^>]+>)$")
                        If m4.Success Then
                            ' Removing the / turns a closing tag such as </mi> into <mi>, and its
                            ' last occurrence is taken as the start.
                            Dim m5 = m4.Value.Remove(1, 1)

                            Dim mc2 = Regex.Matches(s5, m5)
                            If mc2.Count Then
                                i = mc2(mc2.Count - 1).Index
                            End If
                        End If
                    End If
                End If
            Catch
                'intentionally empty
            End Try

            Return i
        End Function

        ''' <summary>
        ''' Grows the token array by one and shifts the tail right so the operator token lands at im
        ''' + 1, e.g. 2 x becomes 2 * x. It also leaves m set to the new token, which Evaluate
        ''' resets before parsing.
        ''' </summary>
        Private Sub InsertOperator(ByVal sOptor As String, ByVal im As Integer)

            ReDim Preserve mc(mc.Length)
            For i As Integer = mc.Length - 1 To im + 1 Step -1
                mc(i) = mc(i - 1)
            Next
            m = Regex.Match(sOptor, "(?<op>[*\^])")
            mc(im + 1) = m

        End Sub

        ''' <summary>
        ''' Wraps bare operator text in &lt;mo&gt;. Text already holding a tag or one of ( ) &lt; _
        ''' ^ ▒ is returned unchanged, an empty string stays empty, and ♫ becomes &lt;mtext&gt;.
        ''' </summary>
        Public Function Enclose_In_mo_tag(s As String) As String
            Dim sMathML As String
            If s = "" Then
                sMathML = ""
            ElseIf Regex.IsMatch(s, "[()<_^▒]") Then
                sMathML = s
            ElseIf s = "♫" Then
                sMathML = "<mtext>♫</mtext>"
            Else
                sMathML = "<mo>" & s & "</mo>"
            End If
            Return sMathML
        End Function

        ''' <summary>
        ''' Returns the start index of the last token in s; it first peeks at the current token and
        ''' then restores m.
        ''' </summary>
        Public Function Get_Previous_Token(ByVal s As String) As Integer

            ' No operator found at the end of string s (tokens like parentheses, root, fractions, etc,)
            ' tokens are written in mathml tags. So the algorithm search:
            ' 1) a tag <mi> or <mn>
            ' 2) </tag> that ends with a Close token
            Dim index, iC1 As Integer

            Dim m_copy As Match = m
            Get_Tag_And_Advance(False)
            m = m_copy
            ' When s ends in ), the loop walks back to its matching ( by counting pairs, and it
            ' stops at index 0 if none matches.
            If s.EndsWith(")") Then

                iC1 = s.Length - 1

                Dim iLP As Integer = 0
                Dim iRP As Integer = 1
                Do While iC1 <> 0 AndAlso iLP <> iRP
                    iC1 = iC1 - 1
                    If s(iC1) = ")" Then iRP = iRP + 1
                    If s(iC1) = "(" Then iLP = iLP + 1
                Loop
            Else


                Dim s1 As String = Regex.Replace(sOperand, "[^()]", "")
                If s1.Length Then
                    index = Regex.Match(Regex.Replace(s1, "\(\)", "@"), "[^@]").Index
                    If index Then
                        index = Regex.Match(sOperand, "(?:(\()[^(]+){" & (1 + index).ToString & "}").Groups(1).Index
                    End If
                End If

                ' Otherwise the result is the later of the last <mi> and the last <mn> in s, or 0
                ' when s has neither.
                Dim ai(1) As Integer

                With s
                    ai(0) = .LastIndexOf("<mi>")
                    ai(1) = .LastIndexOf("<mn>")
                    Array.Sort(ai)
                    If ai(1) = -1 Then Return 0
                    If ai(1) < index Then iC1 = index + 1
                    iC1 = ai(1)
                End With
            End If

            Return iC1

        End Function
    End Class
End Class
