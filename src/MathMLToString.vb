' Turns a MathML fragment into a one-line text formula: fractions become (a)/(b), powers use ^,
' subscripts use _, roots become powers of 1/n, and tables keep their tags. ConvertToString builds
' the shared regex patterns and replaces character entities using two tab-separated files, then
' hands over to ConvertToStringB. ConvertToStringB normalises the markup, hides mtext contents and
' table tags behind placeholders, and calls FromInnerToOuter, which rewrites the innermost
' elements repeatedly through FractionOrExp and the nested ParseML token parser.
' RemoveExtraParentheses then prunes brackets by context. State lives in shared fields (patterns,
' reMathML, bMissingOp, the keep characters, lstText), so ConvertToString must run first, and
' concurrent calls share that state.
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Math
Imports System.Threading
Imports System.Xml
Imports System.Web.HttpUtility

Public Class MathMLToString
    ''' <summary>
    ''' Untyped shared patterns that ConvertToString rebuilds on every call. sOp and sNum end in a
    ''' "| " alternative that serves as an insertion point for extra symbols read from the entity
    ''' file, and that alternative is removed once loading is done.
    ''' </summary>
    Private Shared sOp, sNum, sVar

    ''' <summary>
    ''' Alternation of function names used to recognise functions before a group. Longer names such
    ''' as log10 and cosh come before log and cos, so the longer name wins at a given position.
    ''' </summary>
    Friend Const sSomeFn As String = "ζ|Γ|∑|∏|∫|log10|log2|log|lim|exp|arcsin|arccos|arctan|arcsec|arccsc|arsech|arcsch|arcoth|acosh|acoth|acsch|asech|asinh|atanh|arcosh|arsinh|artanh|floor|round|norm|conj|coth|csch|sech|acos|acot|acsc|asec|asin|atan|cosh|sign|sinh|sqrt|tanh|abs|cos|cot|csc|exp|log|sec|sin|sqr|tan|ln|re|im"
    'Regex that matches common operators
    Friend Const op = "<mo[^>]*>(?<op>[^<]+)<\/mo>"
    'Regex that matches Numbers
    Friend Const num = "<mn[^>]*>(?<num>[^<]+)<\/mn>"
    'Regex that matches variable
    Friend Const var$ = "<mi[^>]*\>(?<var>[^<]+)<\/mi>"
    ''' <summary>
    ''' Matches an mm element and captures its content in the group "mm".
    ''' </summary>
    Friend Const mm = "<mm[^>]*\>(?<mm>[^<]+)<\/mm>"
    ''' <summary>
    ''' Lazily captures the content of an mtext element in group 1. ConvertToStringB uses it to
    ''' stash texts, and FractionOrExp uses it to keep text placeholders apart from formula parts.
    ''' </summary>
    Friend Const text = "<mtext[^>]*>((?:(?!<\/?mtext\b[^>]>).)*?)<\/mtext>"
    Friend Const LineBreak = "<mspace\s+linebreak[^>]*(\>([^<]*)<\/mspace>|\/>)"
    ''' <summary>
    ''' The order op, num, var, text, mm is the order of the alternatives in sreMathML, so at a
    ''' given position an mo element is tried before the others.
    ''' </summary>
    Friend Shared vStr As String() = {op, num, var, text, mm}

    'in next line (?s) means treat a dot as any character
    Friend Shared sreMathML As String = "(?s)" + Join(vStr, "|") + "|\(|\)|\||◙|♂|!|〚|〛|⦃|\r\n}"
    ''' <summary>
    ''' Characters that stand for parentheses which must survive pruning. They default to ⸨ and ⸩,
    ''' which ConvertToStringB also uses as temporary replacements for every ( and ).
    ''' </summary>
    Friend Shared sKeepLP$, sKeepRP$
    ''' <summary>
    ''' Rebuilt on every ConvertToString call. FractionOrExp and ParseML.insertOperator call it, so
    ''' ConvertToStringB must not run before ConvertToString has set it.
    ''' </summary>
    Friend Shared reMathML As Regex 'parses for common items to parse
    ''' <summary>
    ''' When True, ParseML inserts "*", "^" or parentheses where operators are implied.
    ''' FromInnerToOuter (msub/msup) and FractionOrExp (subindex) switch it off temporarily and
    ''' restore it.
    ''' </summary>
    Friend Shared bMissingOp As Boolean
    Friend Shared bPreserveAllLPRP As Boolean
    ''' <summary>
    ''' Entry point. It returns a String typed as Object. Because the Catch is empty, any exception
    ''' (for example a missing entity file) makes the result "".
    ''' </summary>
    Public Shared Function ConvertToString(sMathML As String, Optional _signoDecimal As String = ".", Optional _separadorMiles As String = ",", Optional bMissingOperators As Boolean = True, Optional OmitBR As Boolean = True,
                                    Optional preserveAllLPRP As Boolean = True, Optional sCharLeftParenthesis$ = "⸨", Optional sCharRightParenthesis$ = "⸩") As Object
        Dim s1$ = "" ' bMissingOperators will process missing multiplication, at the price of a slower execution, and may show bugs.
        Try
            bPreserveAllLPRP = preserveAllLPRP
            sKeepLP = sCharLeftParenthesis
            sKeepRP = sCharRightParenthesis
            ' An empty argument falls back to the default keep character.
            If sKeepLP = "" Then
                sKeepLP = "⸨"
            End If
            If sKeepRP = "" Then
                sKeepRP = "⸩"
            End If
            ' Each keep character is added as its own alternative with a backslash escape. With
            ' the defaults this appends "|\⸨|\⸩" to sreMathML.
            reMathML = New Regex(sreMathML + "|\" + sKeepLP + "|\" + sKeepRP)
            bMissingOp = bMissingOperators
            ' With "." and "," as separators this matches "1,234.5", "12", ".5" or "2e-3", as well
            ' as &emsp;, ∞, П and a single space. The thousands separator is inserted unescaped,
            ' while the decimal sign is escaped.
            sNum = "(?<num>&emsp;|∞|П|(([0-9]{1,3}" + _separadorMiles + "[0-9]{3}(?![0-9])|[0-9])+\" + _signoDecimal + "?[0-9]*|[0-9]*\" + _signoDecimal + "?[0-9]+)([eE][-+]?[0-9]+)?| )"
            ' The named group op is what ParseML reads as the operator text. The nested sum group
            ' marks ∑, ∫ and ∏.
            sOp = "(?<op>º|'|″|‴|∈|,|-|−|\=|\<|\>|≠|≈|≤|≥|\+|ζ|\*|▒|(?<sum>∑|∫|∏)|Γ|\/|\^|_|nand|mod|and|nor|xor|not|or|%|!| )"
            sVar = "(?<var>[a-zA-Zℙℂ¯\p{L}'″‴ ]+)"
            ' The file is resolved against the current working directory, not against the assembly
            ' location.
            Dim s2$ = IO.Path.GetFullPath("entities-mathml.txt")
            ' Collect every numeric character reference. The key is normalized to lowercase hex
            ' without leading zeros, so "&#8721;" and "&#x02211;" both give "&#x2211;". The value
            ' is the spelling found in the text.
            Dim c2 As MatchCollection = Regex.Matches(sMathML, "&#x?0*([^;]+);") 'so will find longer names of entities that include numbers
            ' Maps each normalised reference to the spelling found in the input, so the entity
            ' file can be matched on one canonical form. When spellings repeat, the first one is
            ' kept.
            Dim d2 As New Dictionary(Of String, String)
            For Each c As Match In c2
                Dim i2 As Integer
                ' The presence of "x" decides hex or decimal parsing. For example "&#8721;" gives
                ' 8721, and Hex(8721) gives the key "&#x2211;".
                If c.Value.IndexOf("x") > -1 Then
                    i2 = Integer.Parse(c.Groups(1).Value, NumberStyles.AllowHexSpecifier)
                Else
                    i2 = Integer.Parse(c.Groups(1).Value)
                End If
                Dim name2$ = "&#x" & LCase(Hex(i2)) + ";"
                If Not d2.ContainsKey(name2) Then d2.Add(name2, c.Value)
            Next
            Using fs2 As New FileStream(s2, FileMode.Open, FileAccess.Read)
                Using sr2 As New StreamReader(fs2)
                    ' The first three lines of the file are a header and are skipped without
                    ' checking.
                    For i As Integer = 1 To 3 'read and discard 3 header lines
                        sr2.ReadLine()
                    Next
                    Do While Not sr2.EndOfStream
                        ' Columns as used here: column 3 forms the key "&…;" looked up in d2,
                        ' column 4 is the replacement text, and column 1 is a code used to
                        ' classify the symbol.
                        Dim line2 = sr2.ReadLine.Split(vbTab)
                        If line2.Length > 4 Then
                            Dim name2 = "&" + line2(3) + ";"
                            If d2.ContainsKey(name2) Then
                                ' Every occurrence of the input's original spelling is replaced
                                ' with the file's text for that entity.
                                sMathML = sMathML.Replace(d2(name2), line2(4))
                                d2.Remove(d2(name2))
                            End If
                            'this takes care of operators that have been xml encoded as &#NNNNN format in the entity file
                            If line2.Length > 4 AndAlso Len(line2(1)) > 1 Then
                                Dim iNum As Integer = 0
                                ' The text of column 1 after its first character is parsed as a
                                ' decimal code point. If parsing fails, iNum stays 0, which
                                ' matches no Case, so s4 stays "".
                                Integer.TryParse(Mid(line2(1), 2), iNum)
                                Dim s4$ = ""
                                ' Select Case takes the first matching range, so 332–382 fall into
                                ' the first branch (both give "v"). Only "o" and "n" change a
                                ' pattern below. For example a code of 8721 falls in 8704–8958 and
                                ' is treated as an operator.
                                Select Case iNum
                                    Case 192 To 382 : s4 = "v" 'letters with diacritics
                                    Case 332 To 1120 : s4 = "v" 'letters with diacritics
                                    Case 8194 To 8195 : s4 = ""
                                    Case 8531 To 8542 : s4 = "n"
                                    Case 8704 To 8958 : s4 = "o"
                                    Case 10752 To 12315 : s4 = "o"
                                    Case 64256 To 64260 : s4 = "v"
                                    Case 119964 To 120015 : s4 = "v"
                                End Select
                                Select Case s4
                                    ' Adds the escaped symbol as a new alternative just before the
                                    ' "| " insertion point, for example "…|!| )" becomes "…|!|c|
                                    ' )". Repeated rows therefore keep adding alternatives.
                                    Case "o" : sOp = Regex.Replace(sOp, "\| ", "|" + Regex.Escape(line2(4)) + "| ")
                                    Case "n" : sNum = Regex.Replace(sNum, "\| ", "|" + Regex.Escape(line2(4)) + "| ")
                                End Select
                            End If
                        End If
                    Loop
                End Using
            End Using
            ' Removing "| " drops the insertion point and leaves the pattern closed, for example
            ' "…|!| )" becomes "…|!)". This must happen after the loading loop, or later
            ' insertions would find no anchor.
            sOp = Replace(sOp, "| ", "")
            sNum = Replace(sNum, "| ", "")

            ' The second file maps raw text in column 1 to a replacement in column 0. Rows with an
            ' empty column 0 are ignored.
            s2 = IO.Path.GetFullPath("Entities.txt")

            'using file stream
            Using fs2 As New FileStream(s2, FileMode.Open, FileAccess.Read)
                Using sr2 As New StreamReader(fs2)
                    'read file line by line
                    While Not sr2.EndOfStream
                        Dim line2 = sr2.ReadLine.Split(vbTab)
                        If line2.Length > 1 AndAlso Len(line2(0)) <> 0 Then
                            ' The search text is escaped, so it matches literally. The replacement
                            ' is passed as a regex replacement string.
                            sMathML = Regex.Replace(sMathML, Regex.Escape(line2(1)), line2(0))
                        End If
                    End While
                End Using
            End Using

            ' By this point reMathML, sOp, sNum and bMissingOp are set for this call, and the
            ' later steps depend on them.
            s1 = ConvertToStringB(sMathML, OmitBR)
        Catch ex As Exception
        End Try
        Return s1
    End Function
    Friend Shared lstText As New List(Of String)
    ''' <summary>
    ''' Second stage, working on markup whose entities are already resolved. If an exception occurs,
    ''' the partly transformed string reached so far is returned.
    ''' </summary>
    Public Shared Function ConvertToStringB(s$, OmitBR As Boolean) As String
        Try
            ' mspace elements with a width become a text space, so they act as a separator token
            ' rather than vanishing.
            s = Regex.Replace(s, "(?s)<mspace width=[^>]+><\/mspace>", "<mtext> </mtext>")
            'mark linebreaks temporarily with a special character
            s = Regex.Replace(s, "<mspace linebreak=(""|')newline(""|')\s*(><\/mspace>|\/>)", "↑")
            'remove empty operators
            s = Regex.Replace(s, "(?i)<mo>(\s*)</mo>", "<mtext> </mtext>")

            ' Any remaining mspace with content becomes a text space. The lookahead stops at the
            ' first closing tag, and without Singleline the dot does not cross line breaks.
            Dim reMspace = New Regex("<mspace[^>]*>(?:(?!<\/mspace[^>]).)*?<\/mspace>", RegexOptions.IgnoreCase)
            s = reMspace.Replace(s, "<mtext> </mtext>")
            ' lstText is shared and indexed by the placeholders inserted below, so it is reset for
            ' each conversion.
            lstText.Clear()
            s = Regex.Replace(s, "^(\s*)|(\s*)$", "")
            Dim mc As MatchCollection = Regex.Matches(s, text)
            Dim icl As Integer, cl As Match
            Dim s1$
            ' Runs from the last match to the first, so replacing a later match never shifts the
            ' Index of earlier ones.
            For icl = mc.Count - 1 To 0 Step -1
                cl = mc(icl)
                s1 = cl.Groups(1).Value.Replace(" ", "&nbsp;").Replace("(", "♪").Replace(")", "♫")
                s1 = Regex.Replace(s1, "(?i)(<mo></mo>|&#xa0;)", " ")
                ' The first stored string comes from the last mtext in the input. Its placeholder
                ' is getTextName(0), which is "917504".
                lstText.Add(s1)
                Dim i% = cl.Index
                s = s.Remove(i, cl.Length)
                s = s.Insert(i, "<mtext>" + getTextName(lstText.Count - 1) + "</mtext>")
            Next
            s = Regex.Replace(s, "(?i)&#xa0;", "<mtext> </mtext>")
            ' From here on, every literal parenthesis, including those inside mo, is ⸨ or ⸩ until
            ' the evaluation rebuilds grouping.
            s = Regex.Replace(s, "\(", "⸨") 'make parentheses temporarily different to avoid problems with left and right parentheses in text
            s = Regex.Replace(s, "\)", "⸩") 'make parentheses temporarily different to avoid problems with left and right parentheses in text
            ' Attribute values switch to single quotes. Later patterns such as stretchy='true' and
            ' "='[" depend on that quoting.
            s = Regex.Replace(s, "=""([^""]*)""", "='$1'") 'substitute the single quote for the double quote in attributes, temporarily
            s = Regex.Replace(s, "^\s*|\s*$", "")
            'next few lines substitute &gt; and &lt; for the < and > symbols, as long as they aren't part of tags
            s = Regex.Replace(s, ">\s*>", ">&gt;")
            s = Regex.Replace(s, "\<\s*\<", "&lt;<")

            ' Collapses mrow wrappers that hold a single element, which reduces the work
            ' FromInnerToOuter has to do.
            s = RemoveExtraRowTags(s)
            If OmitBR Then s = s.Replace(vbCr, "").Replace(vbLf, "")
            'Shows stretchy VERTICAL operators
            Dim c As MatchCollection = Regex.Matches(s, "<mo[^>]*(stretchy\s*=\s*'[^']*')((?!<\/?\bmo>).)*([⸩\)}\]\/\|])<\/mo>")
            ' Marks stretchy closing delimiters. Group 2's last capture is the character just
            ' before the delimiter, so Index+1 inserts the marker right in front of it, for
            ' example "<mo stretchy='true'>⇈⸩</mo>". ↓ is used when stretchy is not 'true'.
            For ic = c.Count - 1 To 0 Step -1
                Dim c1 = c.Item(ic)
                Dim i = c1.Groups(2).Index + 1
                If c1.Value.Contains("stretchy='true") Then
                    s = s.Insert(i, "⇈")
                Else
                    s = s.Insert(i, "↓")
                End If
            Next
            'consider that [ delimiter is represented by the ⸨ symbol at this point
            c = Regex.Matches(s, "<mo[^>]*(stretchy\s*=\s*'[^']*')((?!<\/?\bmo>).)*([\({\[⸨])<\/mo>")
            ' Marks opening delimiters the same way, but Index+2 puts the marker after the
            ' delimiter, for example "<mo stretchy='false'>⸨↓</mo>".
            For ic = c.Count - 1 To 0 Step -1
                Dim c1 = c.Item(ic)
                Dim i = c1.Groups(2).Index + 2
                If c1.Value.Contains("stretchy='true") Then
                    s = s.Insert(i, "⇈")
                Else
                    s = s.Insert(i, "↓")
                End If
            Next

            ' Drops the attributes of mo and mi elements that contain no nested element of the
            ' same name.
            s = Regex.Replace(s, "<mo [^>]*>((?:(?!(<mo[^>]*>|</mo>)).)*)</mo>", "<mo>$1</mo>")
            s = Regex.Replace(s, "<mi [^>]*>((?:(?!(<mi[^>]*>|</mi>)).)*)</mi>", "<mi>$1</mi>")
            s = Regex.Replace(s, ">\s*\<", "><") 'removes spaces between tags- does not remove spaces inside tags
            If OmitBR Then s = Regex.Replace(s, "\<br\s*\/?>", "", RegexOptions.IgnoreCase)
            ' Removes annotation elements so that alternative encodings do not enter the formula.
            s = Regex.Replace(s, "(?s)<annotation(.?)*<\/annotation[^>]*>", "")
            s = Regex.Replace(s, "<\/?mstyle[^>]*>", "")
            s = Regex.Replace(s, "(?s)<!--(?:(?!-->).)*-->", "")

            s = Regex.Replace(s, "<mo[^>]+>\(</mo>", "(")
            s = Regex.Replace(s, "<mo[^>]+>\)</mo>", ")")
            s = Regex.Replace(s, "<mrow [^>]+>", "<mrow>")

            ' An mo holding a parenthesis becomes a keep character, which RemoveExtraParentheses
            ' never prunes.
            s = Regex.Replace(s, "<mo ?[^>]*>\(<\/mo>", sKeepLP)
            s = Regex.Replace(s, "<mo ?[^>]*>\)<\/mo>", sKeepRP)

            'hide table tags while evaluating
            s = Regex.Replace(s, "<\/(mtable|table|mtr|mlabeledtr|tr|mtd|td)>", "⏸/$1⏸")
            s = Regex.Replace(s, "<(mtable|table|mtr|mlabeledtr|tr|mtd|td)[^>]*>", "⏸$1⏸")
            ' Resolves every nested element from the innermost outward. FractionOrExp then
            ' evaluates whatever sequence remains at the top level as a row.
            s = FromInnerToOuter(s) '(this evaluates core items and removes null tags)
            s = FractionOrExp(s, fracExpSqrtType.Row) 'goes from the outer to the inner tags for the rest of the conversion
            ' Strips the attributes from any element still present.
            s = Regex.Replace(s, "<([a-z_A-Z0-9]+)\s+[^>]*>", "<$1>")
            s = Regex.Replace(s, ">\s+\<", "><")

            ' "^′" becomes "′", so primes follow their base directly, as in f′.
            s = Regex.Replace(s, "\^([′″‴])", "$1")

            ' Removes the closing ¡ after the ▒ marker produced for under/over constructs.
            s = s.Replace("▒¡", "▒")

            s = Regex.Replace(s, "<\/?math\s*>", "")
            s = RemoveExtraParentheses(s, True)

            ' For each ")(" from the right, finds the "(" that opens the left group and steps back
            ' over a run of "(". It inserts "*" unless the character before is "_" or the text
            ' before ends in a function name. For example "(a)(b)" gives "(a)*(b)", while
            ' "(sin)(x)" and "x_((1)(2)" are left unchanged.
            If bMissingOp Then
                c = Regex.Matches(s, "\)\(")
                Dim i%
                For ic = c.Count - 1 To 0 Step -1
                    i = s.Substring(0, c(ic).Index).LastIndexOf("(")
                    Do While i > 0 AndAlso s(i) = "("
                        i -= 1
                    Loop
                    If i = 0 OrElse s(i) <> "_" Then
                        If Not Regex.Match(s.Substring(0, c(ic).Index), "((" + sSomeFn + ")((_|\^)\(?[-\d]+)?\)?(•|\*)*)$").Success Then
                            s = s.Insert(c(ic).Index + 1, "*")
                        End If
                    End If
                Next
            End If

            ' The spacing macron becomes the combining macron, so it attaches to the previous
            ' character.
            s = s.Replace("¯", "̄")

            'SUBSTITUTES TEXTS
            c = Regex.Matches(s, "<mtext[^>]*>(\d+)<\/mtext>")
            For ic = c.Count - 1 To 0 Step -1
                Dim m = c.Item(ic)
                Dim iText As Integer
                If Integer.TryParse(m.Groups(1).Value, iText) Then
                    ' Subtracts the offset used by getTextName. For example "917505" gives index
                    ' 1, the second stored text.
                    iText -= 917504
                    s = s.Remove(m.Index, m.Length)
                    s = s.Insert(m.Index, Chr(34) + lstText(iText).Replace("&nbsp;", " ") + Chr(34))
                End If
            Next

            s = Regex.Replace(s, "<mo><\/mo>|<mi><\/mi>", "")
            ' Removes empty quoted texts left by blank mtext elements.
            s = s.Replace("""""", "")
            ' Strips every remaining tag. Table tags survive because they are still hidden as ⏸
            ' markers.
            s = Regex.Replace(s, "<\/?[^>]+>", "")
            s = RemoveExtraParentheses(s, True)
            'put back table tags instead of the temporary special characters, for the benefit of the MathML grid control
            s = Regex.Replace(s, "⏸\/(mtable|table|mtr|mlabeledtr|tr|mtd|td)⏸", "</$1>")
            s = Regex.Replace(s, "⏸(mtable|table|mtr|mlabeledtr|tr|mtd|td)⏸", "<$1>")
            ' Done after tag stripping, so restored < and > cannot be taken for tags.
            s = s.Replace("&lt;", "<").Replace("&gt;", ">")
            s = Regex.Replace(s, "↑", vbCrLf)
            s = Regex.Replace(s, "([\r\n]+)$", "")
            s = s.Replace("♪", "(").Replace("♫", ")")
            ' Results that contain a table are wrapped in math again, so that a MathML consumer
            ' can still read the grid.
            If s.IndexOf("<mtable>") > -1 Then s = "<math>" + s + "</math>"
        Catch ex As Exception
        End Try
        Return s
    End Function

    ''' <summary>
    ''' Adds a fixed offset to a lstText index. ConvertToStringB subtracts the same offset, so 2
    ''' gives "917506", which maps back to 2.
    ''' </summary>
    Public Shared Function getTextName(i%) As String
        Return (917504 + i).ToString
    End Function

    ''' <summary>
    ''' Selects how FractionOrExp combines its content. FromInnerToOuter maps tag names to these
    ''' values through its own array, not through their order here.
    ''' </summary>
    Public Enum fracExpSqrtType
        fraction
        Exponent
        Sqrt
        Row
        subindex
        Root
        UnderOver
        Fenced
        Subsup
        Parentheses
    End Enum
    ''' <summary>
    ''' Repeatedly finds elements with no nested element of the relevant kinds, evaluates their
    ''' content recursively, and replaces each one with its linear form. A pass that replaces
    ''' anything sets b, which forces another full pass, so the loop ends only when a pass changes
    ''' nothing. If an exception occurs, the string reached so far is returned.
    ''' </summary>
    Public Shared Function FromInnerToOuter(sMath$) As String
        'Find the innermost tags and process them first
        'Then iterate until there are no tags left to process
        Dim smr2$
        ' The order matters: rows and tables come before mrow, and from mrow onward the position
        ' minus Index0 indexes fracExpSqrt. For example mfrac is at 10, and 10−5 gives 5, which is
        ' fraction. msup gives Exponent and mfenced gives Fenced.
        Dim aTags() As String = {"mtr", "tr", "mlabeledtr", "table", "mtable", "mrow", "msup", "msub", "msqrt", "mroot", "mfrac", "mfenced", "munderover", "msubsup", "mover", "munder", "("}
        ' Static, so it is built once per process: "mtr|tr|…|munder|\(", used to exclude every
        ' listed tag in pp22.
        Static pp1 As String = Join(aTags, "|").Replace("(", "\(")
        Static fracExpSqrt() As fracExpSqrtType = New fracExpSqrtType() {fracExpSqrtType.Row, fracExpSqrtType.Exponent, fracExpSqrtType.subindex, fracExpSqrtType.Sqrt, fracExpSqrtType.Root, fracExpSqrtType.fraction, fracExpSqrtType.Fenced}
        Static Index0% = Array.IndexOf(aTags, "mrow")
        ' Replacing "tag" also renames the capture group (?<tag>) to the tag name itself, which is
        ' why the content is read back as cm.Groups(sM). pp21 excludes only nesting of the same
        ' tag, while pp22 excludes every listed tag.
        Dim pp21 As String = "<tag[^>]*>(?<tag>(?:(?!<tag[^>]*|<\/tag).)*?)<\/tag>" 'this gets all inner tags with no inner tag
        Dim pp22 As String = "<tag[^>]*>(?<tag>(?:(?!</?(tags)\b[^>]*>).)*?)<\/tag>"

        Try
            Dim b As Boolean
            Do
                If sMath = "" Then Exit Do
                b = False
                For im = 0 To aTags.Length - 1
                    Dim sM As String = aTags(im)
                    Dim c As MatchCollection
                    ' The "(" pseudo-tag matches the innermost parenthesis pair, with its content
                    ' in a group named mrow.
                    If sM = "(" Then
                        c = Regex.Matches(sMath, "\((?<mrow>[^()]*)\)") 'This gets the inner parentheses content
                    ElseIf Regex.IsMatch(sM, "mover|msub|msup|munderover|munder|tr|mtr|mlabeledtr|table|mtable") Then
                        c = Regex.Matches(sMath, pp21.Replace("tag", sM))
                    Else
                        c = Regex.Matches(sMath, pp22.Replace("tags", pp1).Replace("tag", sM))
                    End If
                    ' Matches are replaced from the last to the first, so earlier match positions
                    ' stay valid in sMath.
                    For ic = c.Count - 1 To 0 Step -1
                        Dim cm As Match = c(ic)
                        If cm.Length <> 0 Then
                            ' Recursion resolves anything nested inside the content first.
                            ' Comments and quoted attribute values are then removed from the
                            ' result.
                            smr2 = FromInnerToOuter(cm.Groups(sM).Value)
                            smr2 = Regex.Replace(smr2, "<!--(?:(?!-->).)*-->", "")
                            smr2 = Regex.Replace(smr2, "=\s*""[^""]*""", "")
                            ' Content that has no markup left is not rewritten, so its enclosing
                            ' element stays as it is for this pass.
                            If Trim(smr2) <> "" AndAlso Regex.IsMatch(smr2, "[<>]") Then
                                Dim iPos3 As Integer
                                iPos3 = Array.IndexOf(aTags, sM)
                                If iPos3 = -1 Then Exit For
                                Dim sPrefix As String = "" 'prepends values with prefixes before inserting them in sMath
                                Select Case sM
                                    Case "mtable", "table"
                                        ' A table becomes ⏸⏸⏸, followed by its raw content and a
                                        ' closing ⏸.
                                        sPrefix = "⏸" + "⏸" + "⏸" + cm.Groups(sM).Value + "⏸"

                                    Case "mtd", "td"
                                        sPrefix = cm.Groups(sM).Value
                                        If sPrefix = "" Then sPrefix = "&nbsp;"

                                    Case "mtr", "mlabeledtr", "tr"
                                        ' Empty cells get &nbsp; so they still count as a cell.
                                        smr2 = Regex.Replace(smr2, "(<m?td>)(<\/m?td>)", "$1&nbsp;$2")
                                        Dim c3 As MatchCollection
                                        ' mtr and mlabeledtr rows read mtd cells, and tr rows read
                                        ' td cells. Each cell is resolved recursively, and the
                                        ' cells are joined with ⏸ and closed with "⏸⏸". For
                                        ' example cells a and b give "a⏸b⏸⏸".
                                        If Regex.IsMatch(sM, "mtr|mlabeledtr") Then
                                            c3 = Regex.Matches(smr2, pp21.Replace("tag", "mtd"))
                                        Else
                                            c3 = Regex.Matches(smr2, pp21.Replace("tag", "td"))
                                        End If
                                        Dim al As New List(Of String)
                                        For ic3 = 0 To c3.Count - 1
                                            sPrefix = c3(ic3).Groups(1).Value
                                            sPrefix = FromInnerToOuter(sPrefix)
                                            al.Add(sPrefix)
                                        Next
                                        ' In a labelled row the first cell is the label, and it is
                                        ' moved to the end of the list.
                                        If sM = "mlabeledtr" Then
                                            al.Add(al(0))
                                            al.RemoveAt(0)
                                        End If
                                        sPrefix = Join(al.ToArray, "⏸") + "⏸" + "⏸"

                                    Case "mfrac", "msqrt", "mroot", "mrow", "("
                                        sPrefix = smr2
                                        ' Whitespace-only content is left as it is and is not
                                        ' passed to FractionOrExp.
                                        If sPrefix.Trim().Length = 0 Then Exit Select
                                        sPrefix = FractionOrExp(smr2, fracExpSqrt(iPos3 - Index0))
                                        If sM = "mfrac" AndAlso Regex.IsMatch(cm.Value, "linethickness\s*=\s*(""|')0", RegexOptions.IgnoreCase) Then
                                            'fraction line with linethickness=0 is rendered as a binomial coefficient
                                            sPrefix = Regex.Replace(sPrefix, "<[^>]+>", "")
                                            ' Tags, the ○ and • markers, and parentheses are all
                                            ' removed, so only "n/k" remains to split at "/".
                                            sPrefix = Regex.Replace(sPrefix, "[•○()]", "")
                                            Dim sPair$() = Split(sPrefix, "/")
                                            sPair(0) = RemoveExtraParentheses(sPair(0), False)
                                            sPair(1) = RemoveExtraParentheses(sPair(1), False)
                                            ' For n over k this gives "<mi>((n!)/(k!*⸨n-k⸩!))</mi>"
                                            ' with the default keep characters. The kept pair
                                            ' around n-k survives parenthesis pruning. The
                                            ' flattened fraction is split at "/" into n and k.
                                            sPrefix = "<mi>((" + sPair(0) + "!)/(" + sPair(1) + "!*" + Add_Fixed_LPRP(sPair(0) + "-" + sPair(1), False) + "!))</mi>"
                                        End If

                                    Case "mfenced"
                                        ' Only the single character after the quote is taken, so
                                        ' open="[" gives "[". When either fence is given,
                                        ' FractionOrExp writes it around the result, and AddLPRP
                                        ' then adds round brackets unless the text is already
                                        ' enclosed.
                                        Dim m1 As Match = Regex.Match(cm.Value, "<mfenced(.*)?open=('|"")([^'""])")
                                        Dim m2 As Match = Regex.Match(cm.Value, "<mfenced(.*)?close=('|"")([^'""])")
                                        Dim sOpen As String = IIf(m1.Length <> 0, m1.Groups(3).Value, "")
                                        Dim sClose As String = IIf(m2.Length <> 0, m2.Groups(3).Value, "")
                                        If (sOpen + sClose).Length <> 0 Then
                                            sPrefix = FractionOrExp(smr2, fracExpSqrt(iPos3 - Index0), sOpen, sClose)
                                        Else
                                            sPrefix = FractionOrExp(smr2, fracExpSqrt(iPos3 - Index0))
                                        End If
                                        sPrefix = AddLPRP(sPrefix)

                                    Case "msub", "msup"
                                        ' Implied-operator insertion is switched off while the
                                        ' script is evaluated, so no "*" lands inside it. The flag
                                        ' is restored after this Case.
                                        Dim _bMissingOp As Boolean = bMissingOp 'disallows certain parentheses removal
                                        bMissingOp = False
                                        If sM = "msup" Then
                                            Dim i% = Array.IndexOf(aTags, "msup")
                                            sPrefix = FractionOrExp(smr2, fracExpSqrt(i - Index0))
                                        Else
                                            smr2 = smr2.Replace("munder", "msub")
                                            Dim i% = Array.IndexOf(aTags, "msub")
                                            sPrefix = FractionOrExp(smr2, fracExpSqrt(i - Index0))
                                            If sM = "munder" Then
                                                Dim s$() = Split(sPrefix, " ")
                                                If s.Length > 1 Then
                                                    sPrefix = s(0) + "_" + AddLPRP(s(1))
                                                End If
                                            End If
                                        End If

                                        ' The flags test whether the raw content begins with an
                                        ' <mi or <mn tag, and whether it ends with one.
                                        Dim bFirstIsFn As Boolean = Regex.IsMatch(smr2, "^(<mi|<mn)")
                                        Dim bLastIsFn As Boolean = Regex.IsMatch(smr2, "(<mi|<mn)$")
                                        ' sRest is the evaluated text without tags and without a
                                        ' single outer pair of parentheses that has no parentheses
                                        ' inside it.
                                        Dim sRest$ = Regex.Replace(sPrefix, "<[^>]+>", "")
                                        sRest = Regex.Replace(sRest, "^\(([^()]+)\)$", "$1")
                                        ' When the script operator came out last, it is moved
                                        ' forward. "a)b^" becomes "a)^(b)", with the operator
                                        ' after the first closing bracket. Without a bracket,
                                        ' "ab^" becomes "^(ab)".
                                        If Regex.IsMatch(sRest, "[_^]$") Then
                                            Dim m = Regex.Match(sRest, "[)\]}" + sKeepRP + "]")
                                            If m.Success Then
                                                sPrefix = sRest.Substring(0, m.Index + 1) + sRest(sRest.Length - 1) + AddLPRP(sRest.Substring(m.Index + 1, sRest.Length - m.Index - 2))
                                            Else
                                                sPrefix = sRest(sRest.Length - 1) + AddLPRP(sRest.Substring(0, sRest.Length - 1)) 'include fn in last parentheses
                                            End If
                                        ElseIf bFirstIsFn Then
                                            If bLastIsFn Then sPrefix = "<mi>" + sRest + "</mi>"
                                        End If
                                        bMissingOp = _bMissingOp

                                    Case "munderover", "msubsup", "mover", "munder" 'sum with a greek sigma
                                        sPrefix = smr2

                                        ' Splits the content into tokens, each being a MathML
                                        ' token, a simple element or an innermost parenthesis
                                        ' group. The first token is the base and the second is the
                                        ' under- or overscript. Fewer than two tokens leaves this
                                        ' match alone.
                                        Dim mc As MatchCollection = Regex.Matches(sPrefix, sreMathML + "|(<([^ >]+)[^>]*>[^<>\(\)]*<\/\\1>|\([^\(\)]+\))")
                                        If mc.Count < 2 Then Continue For
                                        Dim s1 = mc(0).Value
                                        Dim s2 = mc(1).Value
                                        If sM = "mover" Then
                                            Dim s3$ = Regex.Replace(s2, "<\/?[^>]*>", "")
                                            'move diacritic forward
                                            If Regex.IsMatch(cm.Value, "accent=[""|']true") OrElse s3 = "" Then
                                                Dim s4$ = Regex.Replace(s1, "<\/?[^>]*>", "")
                                                If Regex.IsMatch(sPrefix, "\u02C6|\x5e") Then
                                                    sPrefix = s4 + "̂"
                                                Else
                                                    sPrefix = s4 + Regex.Replace(s2, "<\/?[^>]*>", "") 'letters with diacritics cannot be separated.
                                                End If
                                            Else
                                                sPrefix = Regex.Replace(s1, "<\/?[^>]*>", "") + Regex.Replace(s2, "<\/?[^>]*>", "")
                                            End If
                                            sPrefix = "<mo>" + sPrefix + "</mo>"
                                        Else
                                            ' A parenthesised script without an operator loses its
                                            ' parentheses, for example "(i)" becomes "i".
                                            If s2.StartsWith("(") AndAlso s2.EndsWith(")") AndAlso Not Regex.IsMatch(s2.Substring(1, s2.Length - 2), sOp) Then s2 = s2.Substring(1, s2.Length - 2)
                                            If mc.Count > 2 AndAlso Not Regex.IsMatch(mc(2).Value, "^(\s*)$") Then
                                                Dim sS2 = mc(2).Value
                                                If sS2.StartsWith("(") AndAlso sS2.EndsWith(")") AndAlso Not Regex.IsMatch(sS2.Substring(1, sS2.Length - 2), sOp) Then sS2 = sS2.Substring(1, sS2.Length - 2)
                                                ' Builds base_under^over followed by a ▒ marker,
                                                ' then strips the tags. For example ∑, i and n give
                                                ' "¡∑_i^n▒¡", and msubsup starts with ‼ instead.
                                                sPrefix = s1 + "_" + s2 + IIf(sS2 <> "<\/?[^>]+>", "^" + sS2, "") + "<mo>▒</mo>"
                                            Else
                                                sPrefix = s1 + "_" + s2 + "<mo>▒</mo>"
                                            End If
                                            sPrefix = Regex.Replace(sPrefix, "<\/?[^>]+>", "")
                                            If sM <> "msubsup" Then
                                                sPrefix = "¡" + sPrefix + "¡"
                                            Else
                                                sPrefix = "‼" + sPrefix + "¡"
                                            End If
                                        End If

                                    Case "mtext"

                                    Case Else
                                        Continue For
                                End Select
                                ' Only a real change triggers another pass, which keeps the outer
                                ' loop from repeating forever on stable text.
                                If sPrefix <> cm.Value Then
                                    sMath = sMath.Remove(cm.Index, cm.Length) 'remove matched tag set
                                    sMath = sMath.Insert(cm.Index, sPrefix)
                                    b = True
                                End If
                            End If
                        End If
                    Next
                Next
            Loop While b
        Catch ex As Exception
        End Try
        Return sMath
    End Function

    ''' <summary>
    ''' Returns the first complete item of s. This is either a balanced mrow, a variable element
    ''' whose parentheses are balanced, leading plain text, or the first two tags. For example
    ''' "&lt;mi&gt;x&lt;/mi&gt;&lt;mo&gt;+&lt;/mo&gt;" gives "&lt;mi&gt;x&lt;/mi&gt;".
    ''' </summary>
    Public Shared Function GetOneTagOr_mrow(s$) As String
        Dim i As Integer, m As Match
        If s.StartsWith("<mrow") Then
            Dim p% = 0, n% = 0
            Dim r As New Regex("<mrow|<\/mrow>")
            ' Counts "<mrow" against "</mrow>" while scanning forward from the start, and stops
            ' when the counts are equal. The cut keeps everything through the matching closing
            ' tag.
            Do
                m = r.Match(s, i)
                If m.Value = "<mrow" Then p += 1 Else n += 1
                i = m.Index + 5
            Loop While p <> n
            s = s.Substring(0, m.Index + m.Length)
            Return s
        End If
        i = s.IndexOf(">") ' first tag
        i = s.IndexOf(">", i + 1) 'second tag
        ' When the first element ends in "(" (optionally followed by ⸨) before "</mi>",
        ' parentheses are balanced from the start and the result is extended to the next "</mi>".
        If Regex.IsMatch(s.Substring(0, i + 1), "\(+⸨*<\/mi>") Then
            'if variable has been enclosed with parentheses, return mrow
            Dim p% = 0, n% = 0
            Dim r As New Regex("\(|\)")
            i = 0
            Do
                m = r.Match(s, i)
                If m.Value = "(" Then p += 1 Else n += 1
                i = m.Index + 1
            Loop While p <> n
            i = s.IndexOf("</mi>", i)
            s = s.Substring(0, i + 5)
        ElseIf Not s.StartsWith("<") Then
            i = s.IndexOf("<")
            s = s.Substring(0, i)
        Else
            ' Here the first element is a leaf, so the text through its second ">" is the whole
            ' element.
            s = s.Substring(0, i + 1)
        End If
        Return s
    End Function

    Public Shared Function AddLPRP(s As String) As String 'add round brackets (L=left, R=right)
        'If text already has LPRP at its first and last chars, no change to text
        'else, wraps the text in a LPRP pair
        Dim a$ = Regex.Replace(s, "<[^>]*>", "")
        Dim m As Match = Regex.Match(a, "\([^\(\)]+\)")
        ' Inner groups that neither start nor end the text are blanked with spaces, which keeps
        ' positions aligned. A group spanning the whole text then shows up as one match. For
        ' example "(x+1)" is unchanged, "x+1" gives "(x+1)", and "(a)+(b)" gives "((a)+(b))".
        Do While m.Success AndAlso m.Index <> 0 AndAlso m.Index + m.Length <> a.Length
            a = a.Remove(m.Index, m.Length)
            a = a.Insert(m.Index, StrDup(m.Length, " "))
            m = Regex.Match(a, "\([^\(\)]+\)")
        Loop
        Dim b$
        If m.Success AndAlso m.Index = 0 AndAlso m.Index + m.Length = a.Length Then
            b = s
        Else
            b = "(" + s + ")"
        End If
        Return b
    End Function
    ''' <summary>
    ''' Same test as AddLPRP, but it looks for ⸨ ⸩ groups and wraps with the keep characters, so the
    ''' brackets survive RemoveExtraParentheses.
    ''' </summary>
    Public Shared Function Add_Fixed_LPRP(s As String, IsFenced As Boolean) As String
        'used for keeping parentheses in factorial expressions or lists
        'If text already has LPRP at its first and last chars, no change to text
        'else, wraps the text in a LPRP pair
        Dim a$ = Regex.Replace(s, "<[^>]*>", "")
        Dim m As Match = Regex.Match(a, "⸨[^⸨⸩]+⸩")
        Do While m.Success AndAlso m.Index <> 0 AndAlso m.Index + m.Length <> a.Length
            a = a.Remove(m.Index, m.Length)
            a = a.Insert(m.Index, StrDup(m.Length, " "))
            m = Regex.Match(a, "⸨[^⸨⸩]+⸩")
        Loop
        Dim b$
        If m.Success AndAlso m.Index = 0 AndAlso m.Index + m.Length = a.Length Then
            b = s
        Else
            b = sKeepLP + s + sKeepRP
        End If
        Return b
    End Function
    Public Shared Function RemoveOuterLPRP(s As String) As String
        Dim hasChanged As Boolean
        Dim i1% = InStr(s, "(") - 1
        If i1 = -1 Then Return s
        Dim i2% = InStrRev(s, ")") - 1
        If i2 = -1 Then Return s

        Do
            hasChanged = False
            Dim str = s.Substring(i1 + 1, i2 - i1 - 1)
            Do
                Dim m As Match = Regex.Match(str, "\(([^()]*)\)")
                If Not m.Success Then Exit Do
                str = str.Replace(m.Value, m.Groups(1).Value)
            Loop
        Loop While hasChanged

        Return s
    End Function
    ''' <summary>
    ''' Repeatedly replaces each innermost mrow whose content has exactly two "&lt;" (a single leaf
    ''' such as &lt;mi&gt;x&lt;/mi&gt;) with that content, until a pass changes nothing. For example
    ''' "&lt;mrow&gt;&lt;mrow&gt;&lt;mi&gt;x&lt;/mi&gt;&lt;/mrow&gt;&lt;/mrow&gt;" loses one level
    ''' per pass. Replace also rewrites identical copies elsewhere.
    ''' </summary>
    Public Shared Function RemoveExtraRowTags(s$) As String
        Dim sMrowPattern$ = "<mrow[^>]*>((?:(?!</?mrow\b[^>]*>).)*?)<\/mrow>"
        Dim hasChanged As Boolean
        Try
            Do
                hasChanged = False
                Dim mc = Regex.Matches(s, sMrowPattern)
                For Each m As Match In mc
                    If Regex.Matches(m.Groups(1).Value, "<").Count = 2 Then
                        s = s.Replace(m.Value, m.Groups(1).Value)
                        hasChanged = True
                    End If
                Next
            Loop While hasChanged
        Catch ex As Exception
        End Try
        Return s
    End Function

    ''' <summary>
    ''' Works in two phases over an array of regex matches. Evaluate first inserts implied operators
    ''' into the array, then AddSubs, MultiplyDivide, Token and TokenB walk it with the shared
    ''' cursor iC and the current match m, concatenating tokens back into text.
    ''' </summary>
    Private Class ParseML
        ''' <summary>
        ''' iC is the cursor into mc, m is the current match and mStr is its text. mc grows as
        ''' insertOperator adds tokens.
        ''' </summary>
        Private iC As Integer
        Private mStr As String = ""
        Private m As Match
        Private mc As Match() = New Match() {}

        ''' <summary>
        ''' Past the end, m becomes a one-space match that has no op group, which ends the operator
        ''' loops in AddSubs and MultiplyDivide.
        ''' </summary>
        Sub Advance()
            iC += 1
            If iC >= mc.Length Then m = Regex.Match(" ", ".")
        End Sub

        ''' <summary>
        ''' An empty collection gives "". Otherwise the matches are copied into the array used by
        ''' the other Evaluate overload.
        ''' </summary>
        Public Function Evaluate(ByVal mc1 As MatchCollection) As String
            If mc1.Count = 0 Then Return ""
            ReDim mc(mc1.Count - 1)
            mc1.CopyTo(mc, 0)
            Return Evaluate(mc)
        End Function

        Public Function Evaluate(vm() As Match) As String
            mc = vm
            Dim l% = mc.Length - 1
            ' A single token is returned as it is, without parsing.
            If l = 0 Then Return mc(0).Value

            Dim i% = 0
            ' Compares each token with the next one. Insertions increase l, so the loop still
            ' reaches the last original token.
            Do While i < l ' l is maximum count
                If Regex.IsMatch(mc(i).Value, "&nbsp;|&emsp;|<mtext") Then
                    i += 1
                ElseIf Regex.Matches(mc(i).Value, "<").Count = 2 AndAlso InStr(mc(i).Value, "></") <> 0 Then ' only one opening and one closing tag
                    i += 1
                Else
                    Dim i2 = i + 1
                    Dim toParse = mc(i2)
                    Dim sTxt = toParse.Value
                    Dim sTxt2 = Regex.Replace(mc(i).Value, "\<\/?[^>]+>", "")
                    If Regex.IsMatch(sTxt, "\u0302-\u0304") Then
                        i2 += 1
                        toParse = mc(i2)
                    End If

                    Dim sOp0 = mc(i).Groups("op").Value
                    ' Classifies both neighbours: sta or sta2 for an mi, stnum or stnum2 for an
                    ' mn, staF or stafn2 for a function name. A ∂ marks a derivative and stops the
                    ' first token from counting as a variable.
                    Dim sta As Boolean = mc(i).Value.StartsWith("<mi")
                    Dim staF As Boolean = Regex.IsMatch(sTxt2, sSomeFn)
                    Dim dIsDeriv As Boolean = Regex.IsMatch(sTxt2, "∂")
                    If dIsDeriv Then sta = False
                    If sTxt2.StartsWith("¡") = False AndAlso Regex.IsMatch(sTxt2, "(" + sSomeFn + ")([_^]\-?\d)?") Then
                        staF = True ' n_1 a_-2 etc
                    End If
                    Dim stnum As Boolean = mc(i).Value.StartsWith("<mn>")
                    Dim sTxt22 = Regex.Replace(toParse.Value, "\<\/?[^>]+>", "")
                    Dim sOp1 = toParse.Groups("op").Value
                    Dim sta2 As Boolean = toParse.Value.StartsWith("<mi")
                    Dim stafn2 As Boolean = Regex.IsMatch(sTxt22, sSomeFn)
                    If sTxt22.StartsWith("¡") = False AndAlso Regex.IsMatch(sTxt22, "^(" + sSomeFn + ")") Then
                        stafn2 = True
                    End If
                    Dim stnum2 As Boolean = toParse.Value.StartsWith("<mn>")

                    ' stfn1: first term is a number, fraction or variable, but not a function
                    Dim stfn1 As Boolean = staF = False AndAlso dIsDeriv = False AndAlso (stnum OrElse mc(i).Groups("frac").Success OrElse sta)
                    Dim stfn2b As Boolean = stafn2 = False AndAlso (stnum2 OrElse toParse.Groups("frac").Success OrElse sta2)
                    ' IsFenced means the token ends in ")" or "⸩", optionally followed by a
                    ' closing mi, mn or mm tag. "(-1)" is removed first, so a trailing inverse
                    ' exponent does not count. InParentheses means the next token opens with a
                    ' bracket.
                    Dim IsFenced = Regex.IsMatch(mc(i).Value.Replace("(-1)", ""), "([\)⸩]\s*(<\/m[inm]>)?)$") 'matches only mrow, mn, and mi tags outgoing of parentheses
                    Dim InParentheses = Regex.IsMatch(toParse.Value, "^((\s*<m[inm]>)?[\(⸨])")

                    ' Two words meeting after a word operator, as in "mod" then "n", get "&nbsp;"
                    ' between them so they do not run together.
                    If (sOp0 <> "") AndAlso (staF = False AndAlso Regex.IsMatch(sOp0, "^\w+$") AndAlso Regex.IsMatch(sTxt22, "^\w+$")) Then
                        insertOperator("&nbsp;", i)
                    ElseIf (staF = False OrElse IsFenced) Then
                        If Not IsFenced OrElse Not InParentheses Then
                            ' A variable followed by a number gets "^", so "<mi>x</mi><mn>2</mn>"
                            ' reads x^2, unless the variable text contains an operator.
                            If sta AndAlso stnum2 Then ' variable followed by number
                                If (Not Regex.IsMatch(sTxt2, sOp)) Then
                                    insertOperator("^", i)
                                    l += 1
                                    i += 1
                                End If
                            ElseIf (stfn1 AndAlso Regex.IsMatch(toParse.Value, "^((<[^>]+>)?\((.*)?\))") AndAlso Regex.IsMatch(sTxt22, "^([()⸨⸩]+[-+*/^]*)") = False) Then
                                'inserts "*" in case operator is being omitted
                                insertOperator("*", i)
                                l += 1
                                i += 1
                            ElseIf (IsFenced AndAlso (InParentheses OrElse stfn2b)) Then
                                If Not (mc(i).Value.EndsWith("</mm>") OrElse staF OrElse Regex.IsMatch(sTxt22, "[,;:\|]")) Then
                                    insertOperator("*", i)
                                    l += 1
                                    i += 1
                                End If
                            ElseIf stfn1 AndAlso (stfn2b OrElse InParentheses OrElse stafn2) AndAlso Not staF AndAlso ((sta AndAlso Not InParentheses) OrElse (stnum AndAlso Not Regex.IsMatch(sTxt22, "^([()⸨⸩]+[-+*/^])"))) Then
                                insertOperator("*", i)
                                l += 1
                                i += 1
                            End If
                        End If
                    End If
                    ' A function followed directly by a plain argument gets parentheses. "(" goes
                    ' after the function, i moves onto the argument, then ")" goes after it, so
                    ' "sin x" becomes sin(x).
                    If bMissingOp AndAlso staF Then
                        If stfn2b AndAlso InStr(toParse.Value, "(") - 1 = -1 Then
                            insertOperator("(", i)
                            l += 1
                            i += 2
                            insertOperator(")", i)
                            l += 1
                            i += 1
                        End If
                    End If
                    i += 1
                End If
            Loop
            ' Second phase: the cursor is reset and sums are parsed until every token is consumed.
            ' The "←" end sentinel is removed from the result.
            m = mc(0)
            iC = 0
            Dim sToken = AddSubs() 'tokens
            Do While iC < mc.Length
                Dim sToken2 = AddSubs()
                sToken += sToken2
            Loop
            sToken = sToken.Replace("←", "")
            Return sToken
        End Function

        ''' <summary>
        ''' Grows the array by one, shifts everything after im one place to the right, and puts the
        ''' new token at im+1. When bMissingOp is off, a space operator is inserted instead of sOp,
        ''' so nothing visible is added.
        ''' </summary>
        Public Sub insertOperator(sOp$, im%)
            Try
                ReDim Preserve mc(mc.Length)
                For i2% = mc.Length - 1 To im + 2 Step -1
                    mc(i2) = mc(i2 - 1)
                Next
                If bMissingOp = False Then
                    mc(im + 1) = reMathML.Match("<mo> </mo>")
                Else
                    mc(im + 1) = reMathML.Match("<mo>" + sOp + "</mo>")
                End If
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Parses one product, then, while the current token has an op group and is not a closing
        ''' bracket, appends the operator and the next product. The bracket test lets TokenB's
        ''' recursive call stop at ")".
        ''' </summary>
        Private Function AddSubs() As String
            Dim Sum As String = ""
            Try
                Sum = MultiplyDivide()
                'while tokens are operators
                While m.Groups.Item("op").Success AndAlso Not Regex.IsMatch(m.Value, "[\)" + sKeepRP + "]")
                    Dim s$ = m.Groups("op").Value
                    Advance()
                    Sum &= s & MultiplyDivide()
                End While
            Catch ex As Exception
            End Try
            Return Sum
        End Function

        ''' <summary>
        ''' Continues while the current token text contains "*". The "*" token is skipped, and the
        ''' sign is written back only when bMissingOp is on.
        ''' </summary>
        Private Function MultiplyDivide() As String
            Dim Product As String = ""
            Try
                Product = Token()
                While m.Groups("op").Success AndAlso InStr(mStr, "*") <> 0
                    Advance()
                    If bMissingOp Then Product &= "*"
                    Product += Token()
                End While
            Catch ex As Exception
            End Try
            Return Product
        End Function

        ''' <summary>
        ''' Minus tokens alone only flip the sign and continue, so "-", "-", x gives "x", while "-",
        ''' x gives "-x". A following token that starts with a double quote (restored text) is
        ''' appended to the term.
        ''' </summary>
        Private Function Token() As String
            Dim t As String = ""
            Dim sign As Integer
            sign = 1
            Do
                t += TokenB()

                If m.Length <> 0 AndAlso m.Value.StartsWith("""") Then
                    t &= m.Value
                    Advance()
                ElseIf Regex.IsMatch(t, "^(-|−)$") Then
                    t = "" : sign = -sign
                Else
                    Exit Do
                End If
            Loop
            Return IIf(sign = -1, "-" + t, t)
        End Function

        ''' <summary>
        ''' Past the end, "←" becomes the current token. It matches "." without an op group, which
        ''' ends the loops, and it is removed later.
        ''' </summary>
        Private Sub Set_mStr_and_m()
            If iC < mc.Length Then
                mStr = mc(iC).Value
                m = mc(iC)
            Else
                mStr = "←"
                m = Regex.Match(mStr, ".")
            End If
        End Sub

        ''' <summary>
        ''' An opening-bracket token with no ")" starts a nested sum. Its closing token is appended
        ''' and skipped, so "(", a, +, b, ")" give "(a+b)". Any other token is taken, and the cursor
        ''' moves on.
        ''' </summary>
        Private Function TokenB() As String
            Dim m1 As Match

            TokenB = ""

            Try
                If iC < mc.Length Then
                    If Regex.IsMatch(mc(iC).Value, "^(<mo[^>]*>)?[\(][^)]*$") Then 'This grabs inner expressions recursively
                        TokenB = "("
                        Advance()
                        Set_mStr_and_m()
                        Dim s2 = AddSubs()
                        TokenB &= s2 & m.Value
                        Advance()
                        Set_mStr_and_m()
                        Exit Function
                    Else
                        m1 = mc(iC)
                        Advance()
                        TokenB = m1.Value
                    End If
                Else
                    mStr = " "
                    Exit Function
                End If

                Set_mStr_and_m()
                If m1.Groups.Item("op").Success Then
                    ' A minus operator is returned unchanged so that Token can count signs.
                    If Regex.IsMatch(m1.Groups("op").Value, "-|−") Then TokenB = m1.Groups("op").Value : Exit Function
                End If

                TokenB = ""

                ' Text and entity tokens use the text group, variables keep their whole match
                ' including tags, and numbers use the num group. Whenever the chosen group is
                ' empty, the whole matched text is used instead.
                If m1.Groups("text").Success OrElse (m1.Value.StartsWith("&") AndAlso m1.Value.EndsWith(";")) Then ' if matched text group or html encoded character
                    TokenB = m1.Groups.Item("text").Value
                ElseIf m1.Groups.Item("var").Success Then
                    TokenB = m1.Value
                ElseIf m1.Groups.Item("num").Success Then
                    TokenB = m1.Groups.Item("num").Value
                End If

                If TokenB = "" Then TokenB = m1.Value

            Catch ex As Exception
            End Try
        End Function

    End Class

    ''' <summary>
    ''' Evaluates the content of one element. Sqrt becomes sqrt(...). Row and Fenced are evaluated
    ''' as a sequence and then wrapped. The other kinds split the content into two operands,
    ''' combined as a fraction, power, subscript or root. The result is then rewrapped in mi or mn,
    ''' or split around text placeholders.
    ''' </summary>
    Public Shared Function FractionOrExp(
                                sm1 As String, what As fracExpSqrtType, Optional sFencedOpen$ = "", Optional sFencedClose$ = "") As String

        Static aTags() As String = {"table", "mtable", "tr", "mtr", "mlabeledtr", "mtd", "td", "mrow", "msup", "msub", "msqrt", "mroot", "mfrac", "mfenced", "munderover", "msubsup", "mover", "mtext", "munder", "mtext", "("}
        Dim s3$ = ""
        Dim doAddParentheses As Boolean = True
        Dim TagsM% = 0
        Try
            ' Records the balance of "(" minus ")" at entry, for the check near the end.
            TagsM = Regex.Matches(sm1, "\(").Count() - Regex.Matches(sm1, "\)").Count()
            sm1 = Regex.Replace(sm1, "<([^>]+)\s+[^>]+>", "<$1>")
            sm1 = Regex.Replace(sm1, "<mo>(\()</mo>", "$1")
            sm1 = Regex.Replace(sm1, "<mo>(\))</mo>", "$1")
            ' Numeric references for the combining macron and circumflex become the characters
            ' themselves, which the exponent handling compares with.
            sm1 = Regex.Replace(sm1, "&#x0*304;|&#0*772;", "̄")
            sm1 = Regex.Replace(sm1, "&#x0*302;|&#0*770;", "̂")

            Dim s1 = ""
            Dim s2 = ""
            Dim mcs As New List(Of Match)
            ' Text that reMathML does not match, between tokens, is added as an extra match whose
            ' op group captures the whole gap. This way the parser sees every character. Working
            ' from the end keeps the insert positions right.
            Dim mc1 As MatchCollection = reMathML.Matches(sm1)
            Dim ctg(mc1.Count - 1) As Match
            mc1.CopyTo(ctg, 0)
            mcs.AddRange(ctg)
            ' Content with no recognised token is returned unchanged.
            If ctg.Length = 0 Then Return sm1
            Dim l% = ctg.Length - 1
            If ctg(l).Index + ctg(l).Length < sm1.Length Then
                Dim i% = ctg(l).Index + ctg(l).Length
                Dim sTxt = sm1.Substring(i, sm1.Length - i)
                mcs.Insert(ctg.Length, Regex.Match(sTxt, "(?<op>.*)"))
            End If
            Dim j% = ctg.Length - 2
            Do While j >= 0
                If j < ctg.Length AndAlso ctg(j).Index + ctg(j).Length < ctg(j + 1).Index Then
                    Dim i1 = ctg(j).Index + ctg(j).Length
                    Dim sTxt = sm1.Substring(i1, ctg(j + 1).Index - i1)
                    mcs.Insert(j + 1, Regex.Match(sTxt, "(?<op>.*)"))
                End If
                j -= 1
            Loop
            If ctg(0).Index <> 0 Then
                Dim sTxt = sm1.Substring(0, ctg(0).Index)
                mcs.Insert(0, Regex.Match(sTxt, "(.*)"))
            End If
            Dim parser As New ParseML
            ' For example "<mi>x</mi>" gives "sqrt(<mi>x</mi>)". After the rewrap below it becomes
            ' "<mi>(sqrt(x))</mi>".
            If what = fracExpSqrtType.Sqrt Then
                s1 = parser.Evaluate(mcs.ToArray)
                s3 = "sqrt" + AddLPRP(s1)
            ElseIf what = fracExpSqrtType.Row OrElse what = fracExpSqrtType.Fenced Then
                s3 = parser.Evaluate(mcs.ToArray)
                ' A lone leading mo is left bare. Anything else is wrapped.
                If sm1.StartsWith("<mo>") = False OrElse mcs.Count > 1 Then
                    If what = fracExpSqrtType.Fenced Then
                        ' Explicit fences other than a plain ( ) pair are written around the
                        ' result, for example "[" and "]" give "[a,b]".
                        If (sFencedOpen + sFencedClose).Length <> 0 AndAlso (sFencedOpen <> "(" OrElse sFencedClose <> ")") Then
                            s3 = sFencedOpen + s3 + sFencedClose
                        Else
                            ' When an attribute remnant such as "='[" shows brackets, they are
                            ' swapped for 〚〛 and ⦃⦄ so pruning leaves them alone. Otherwise a
                            ' keep-character pair is added.
                            Dim M As Match = Regex.Match(s3, "(?:=\s*'\s*)([\[\]{}])")
                            If M.Success Then
                                'in order to preserve the square or curly brackets enclosed in mfenced tags
                                s3 = s3.Replace("[", "〚").Replace("]", "〛")
                                s3 = s3.Replace("{", "⦃").Replace("}", "⦄")
                            Else
                                s3 = Add_Fixed_LPRP(s3, True)
                            End If
                        End If
                    Else
                        s3 = AddLPRP(s3)
                    End If
                End If

            Else
                Dim bMissingOp0 = bMissingOp
                ' Implied operators are off while the operands of a subscript are split. The flag
                ' is restored after the split.
                If what = fracExpSqrtType.subindex Then bMissingOp = False
                ' Matches a leading "(" or keep character at the start, optionally inside an
                ' opening and closing tag, such as "<mrow>(".
                Dim mLeadingLP = Regex.Match(sm1, "^((<[^>]+>)?(\(|\" + sKeepLP + ")(<[^>]+>)?)") 'Matches <mrow> \(
                Dim iPos As Integer = IIf(mLeadingLP.Success, mLeadingLP.Index, -1)
                Dim mClosingRP As Match
                If mLeadingLP.Success = False Then
                    ' Without a leading bracket, an exponent whose base ends in a closing bracket
                    ' before a tag uses the text up to that bracket as its base. Otherwise the
                    ' first operand runs through the second ">", which is the first leaf element.
                    mClosingRP = Regex.Match(sm1, "[)}\]\" + sKeepRP + "]<")
                    If mClosingRP.Success AndAlso what = fracExpSqrtType.Exponent AndAlso Regex.Matches(sm1, "<\/").Count < 2 Then
                        s1 = sm1.Substring(0, mClosingRP.Index + 1)
                    Else
                        s1 = Regex.Match(sm1, "(?:[^>]+>){2}").Value
                    End If
                    s2 = sm1.Substring(s1.Length)
                ElseIf iPos = -1 OrElse mcs.Count = 2 Then
                    s1 = mcs(0).Value
                    s2 = mcs(1).Value
                ElseIf s1.StartsWith("<") Then
                    s1 = Regex.Match(sm1, "(?:[^>]+){2}").Value
                Else
                    ' record all matching parentheses in fraction
                    Dim BracketsCount = 1
                    Dim BracketsMcount = 0
                    iPos = mLeadingLP.Length - 1 ' where the numerator ends
                    s1 = sm1.Substring(0, iPos + 1)

                    For iPos = iPos + 1 To sm1.Length - 1
                        If Regex.IsMatch(sm1(iPos), "\(|\" + sKeepLP) Then
                            BracketsCount += 1
                        End If
                        If Regex.IsMatch(sm1(iPos), "\)|\" + sKeepRP) Then
                            BracketsMcount += 1
                        End If
                        s1 += sm1(iPos)
                        If BracketsCount = BracketsMcount Then
                            Exit For
                        End If
                    Next
                    If sm1(0) = "<" Then s1 &= sm1.Substring(s1.Length, mLeadingLP.Groups(2).Length + 1)
                    s2 = sm1.Substring(s1.Length)
                    Dim m As Match = Regex.Match(s2, "^([^<]*<\/\w+>)")
                    Do While m.Success
                        s1 &= m.Value
                        s2 = sm1.Substring(s1.Length)
                        m = Regex.Match(s2, "^([^<]*<\/\w+>)")
                    Loop
                    s1 = "(" + s1 + ")"
                    s2 = "(" + s2 + ")"
                End If
                bMissingOp = bMissingOp0

                If what = fracExpSqrtType.fraction Then
                    ' For example operands a and b give "((<mi>a</mi>)/(<mi>b</mi>))". After tag
                    ' removal it becomes "<mi>((a)/(b))</mi>", which RemoveExtraParentheses later
                    ' thins out.
                    s1 = AddLPRP(s1)
                    s2 = AddLPRP(s2)
                    s3 = AddLPRP(s1 + "/" + s2)
                ElseIf what = fracExpSqrtType.Exponent Then
                    ' Only for a base that is not a function. A base with an operator and more
                    ' than one element is wrapped. A bar or hat overscript becomes the matching
                    ' combining mark right after the base, and the Try is left at once.
                    If Regex.Match(s1, sSomeFn).Success = False Then
                        If Regex.IsMatch(s1, "<op>") OrElse Regex.IsMatch(s1, Regex.Replace(sOp, "\|<|\|>", "")) Then
                            If Regex.Matches(s1, "<").Count > 2 Then
                                s1 = AddLPRP(s1)
                            End If
                            If s2 = "<mo>¯</mo>" Then
                                s1 = Regex.Replace(s1, "<[^>]>", "")
                                s2 = "̄"
                                s3 = s1 + s2
                                Exit Try
                            ElseIf s2 = "<mo>^</mo>" Then
                                s1 = Regex.Replace(s1, "<[^>]>", "")
                                s2 = "̂"
                                s3 = s1 + s2
                                Exit Try
                            Else
                                s3 = s1 + "^" + s2
                                If s1.IndexOf("(") = -1 AndAlso s2.IndexOf("(") = -1 Then doAddParentheses = False
                            End If
                        End If
                    End If
                    ' Primes are written straight after the base, with tags and parentheses
                    ' removed, so f and ″ give "f″". In every other case s3 is set again to s1^s2.
                    If Regex.IsMatch(s2, "[′″‴]") Then
                        s3 = s1 + s2 'prime should always appear immediately after a variable
                        s3 = Regex.Replace(s3, "<[^>]+>|\(|\)", "")
                    Else
                        s3 = s1 + "^" + s2
                    End If

                ElseIf what = fracExpSqrtType.subindex Then
                    ' For example operands x and 1 give "(x)_(1)". "*" is removed from the
                    ' subscript, and no outer parentheses are added later.
                    s3 = AddLPRP(s1) + "_" + AddLPRP(s2.Replace("*", ""))
                    doAddParentheses = False
                ElseIf what = fracExpSqrtType.Root Then
                    ' A radicand with an operator is held in keep characters. For example x and 3
                    ' give "(x)^(1/(3))", ignoring tags.
                    If Regex.IsMatch(s1, sOp) Then
                        s1 = Add_Fixed_LPRP(s1, False)
                    End If
                    s3 = AddLPRP(s1) + "^" + AddLPRP("1/" + AddLPRP(s2))
                Else
                    s3 = s1 + "^" + s2
                End If

            End If
        Catch ex As Exception
        End Try

        Dim bFirstIsFn As Boolean = Regex.IsMatch(s3, "^(<mi|<mn)")
        Dim bLastIsFn As Boolean = Regex.IsMatch(s3, "(<mi|<mn)$")
        ' When text placeholders are present, inner tags are stripped and each non-text stretch is
        ' wrapped in mi. The loop runs from c.Count down to -1: the first step closes any trailing
        ' part, each match gets "</mi>" before and "<mi>" after, and -1 opens the leading part.
        ' For example "a<mtext>917504</mtext>b" becomes
        ' "<mi>a</mi><mtext>917504</mtext><mi>b</mi>".
        Dim c As MatchCollection = Regex.Matches(s3, text)

        Try
            If c.Count Then
                s3 = Regex.Replace(s3, "<\/?(mi|mn|mo|mm)>", "")
                c = Regex.Matches(s3, text)
                For ic As Integer = c.Count To -1 Step -1
                    Dim cl As Match
                    If ic = c.Count Then
                        cl = c(c.Count - 1)
                        If cl.Index + cl.Length < s3.Length Then s3 &= "</mi>"
                    ElseIf ic = -1 Then
                        If c(0).Index > 0 Then s3 = s3.Insert(0, "<mi>")
                    Else
                        cl = c(ic)
                        s3 = s3.Insert(cl.Index + cl.Length, "<mi>")
                        s3 = s3.Insert(cl.Index, "</mi>")
                    End If
                Next
            Else
                Dim bMatchOp As Boolean = Regex.IsMatch(s3, "^(<mo>)[^>]+(<\/mo>)$")
                s3 = Regex.Replace(s3, "<\/?(mi|mn|mo|mm)[^>]*>", "")
                Dim s4 As String = s3
                ' A numeric result goes in mn. A lone mo result stays bare. Anything else gets
                ' parentheses when doAddParentheses allows it, and then goes in mi.
                If IsNumeric(s4) Then
                    s3 = "<mn>" + s4 + "</mn>"
                ElseIf bMatchOp = False Then
                    If doAddParentheses Then s3 = AddLPRP(s4)
                    s3 = "<mi>" + s3 + "</mi>"
                End If
            End If

            If TagsM <> Regex.Matches(sm1, "\(").Count - Regex.Matches(sm1, "\)").Count Then
                Throw New Exception("error: parentheses do not match")
            End If
        Catch ex As Exception
        End Try
        ' Empty "()" pairs are dropped from the result.
        Return s3.Replace("()", "")
    End Function

    ''' <summary>
    ''' Repeatedly takes an innermost group and decides from its neighbours whether it is needed.
    ''' Brackets are first swapped for ○ and •. A kept group is written back as ( ), so the ○…•
    ''' pattern no longer sees it. The loop ends when no ○…• pair remains.
    ''' </summary>
    Public Shared Function RemoveExtraParentheses(ByVal s As String, doBrackets As Boolean) As String
        Dim M1Cnt% = 0
        Try
            ' M1Cnt records the opener-minus-closer balance, counting (, ⸨ and [, so it can be
            ' compared at the end when doBrackets is set.
            M1Cnt = Regex.Matches(s, "[\(⸨\[]").Count - Regex.Matches(s, "[\)⸩\]]").Count
            Dim LP$ = "("
            Dim RP$ = ")"
            Dim RP2$ = "•"
            Dim LP2$ = "○"

            s = s.Replace(LP, LP2).Replace(RP, RP2)
            s = s.Replace("<mi>", "").Replace("</mi>", "")
            Dim i1 As Integer = 0
            Do
                Dim m = Regex.Match(s, LP2 + "[^" + LP2 + RP2 + "]*" + RP2)

                If Not m.Success Then Exit Do
                If m.Length = 0 Then
                    i1 += 1
                    If i1 > 0 Then
                        Exit Do
                    End If
                Else
                    s = s.Remove(m.Index + m.Length - 1, 1)
                    s = s.Insert(m.Index + m.Length - 1, RP2)
                    s = s.Remove(m.Index, 1)
                    s = s.Insert(m.Index, LP2)

                    ' Each branch below either clears bKeepLeft, which drops the pair, or jumps to
                    ' cn with the current value.
                    Dim bKeepLeft = True
                    Dim sBefore = s.Substring(0, m.Index)
                    Dim sGroup = s.Substring(m.Index, m.Length)
                    Dim sAfter = s.Substring(m.Index + m.Length)
                    ' True when the first real character after the group is a letter.
                    Dim bNextToLP_PRP = Regex.IsMatch(sAfter, "^([○•]*\p{L})")

                    Dim s2$ = ""
                    ' s2 is the character, or the &nbsp; entity, just before the group, and s3 the
                    ' one just after. For an enclosing group not yet judged, these are still ○ and
                    ' •.
                    s2 = Regex.Match(sBefore, "(&nbsp;|.{1})$").Value
                    ' True when the text before ends in a function name, optionally with a _ or ^
                    ' index, closing markers or "*". That is why "sin(2)" keeps its parentheses
                    ' while "+(2)" loses them.
                    Dim bBeforeHasFn As Boolean = Regex.Match(sBefore, "((" + sSomeFn + ")(((_|\^)\(?[-\d]+)?\)?(•|\*)*)?)$").Success
                    ' True when the text before ends in a letter, possibly surrounded by markers.
                    Dim bBeforePunct As Boolean = Regex.IsMatch(sBefore, "(○*\p{L}{1}•*)$")
                    Dim s3 = ""
                    If sAfter.Length <> 0 Then s3 = sAfter(0)
                    Dim m2 As Match = Regex.Match(sGroup, "(○*[\p{L}]*•*)$") 'last function in sGroup, if any
                    ' True when the whole group is letters between markers, such as "○x•".
                    Dim bGroupIsJustAFunction As Boolean = Regex.IsMatch(sGroup, "^(" + m2.Value + ")$")
                    Dim bGroupIsAFunction As Boolean = m2.Success
                    ' Looks for a known function name, with an optional index, at the end of the
                    ' group. m2aStartsGroup is set when that tail also starts the group, meaning
                    ' the group is only a function.
                    Dim m2a As Match = Regex.Match(sGroup, "((ζ|Γ|∑|∏|∫|log10|log2|log|lim|exp|arcsin|arccos|arctan|arcsec|arccsc|arsech|arcsch|arcoth|acosh|acoth|acsch|asech|asinh|atanh|arcosh|arsinh|artanh|floor|round|norm|conj|coth|csch|sech|acos|acot|acsc|asec|asin|atan|cosh|sign|sinh|sqrt|tanh|abs|cos|cot|csc|exp|log|sec|sin|sqr|tan|ln|re|im)([_\^]?(\(?[\-−\d]+)?\)?[•*]*)?)$")
                    Dim m2aExists As Boolean = False
                    Dim m2aStartsGroup As Boolean = False
                    If m2a.Success Then
                        m2aExists = True
                        m2aStartsGroup = Regex.IsMatch(sGroup, "^(○*" + Regex.Escape(m2a.Value) + ")")
                    End If
                    Dim opMatches As MatchCollection = Regex.Matches(sGroup, sOp)
                    Dim sGroupOps = ""
                    For ik% = 0 To opMatches.Count - 1
                        sGroupOps += opMatches(ik).Value
                    Next
                    Dim bIsOp = opMatches.Count > 0
                    ' True when the group's only operator is "_".
                    Dim bIsOpBeginsParam As Boolean = opMatches.Count = 1 AndAlso opMatches(0).Value = "_"
                    ' Numeric once the markers at both ends and any "_" are removed, for example
                    ' "○3.5•".
                    Dim bIsNum = IsNumeric(sGroup.Substring(1, sGroup.Length - 2).Replace("_", ""))
                    ' The group counts as a list when, outside quoted text, it holds ",", ":",
                    ' "¶", or a ";" that does not end an entity like "&nbsp;".
                    Dim bAllIsCSV As Boolean = Regex.IsMatch(Regex.Replace(sGroup, """(.*)?""", ""), "[,:¶]|(?<!&[#\w]+);")
                    Dim bIsOnlyOp As Boolean = Regex.IsMatch(sGroup, "^(○*" + sOp + "•*)$")
                    Dim bIsName = Regex.IsMatch(sGroup, "^(○*\w+•*)$")
                    ' Dropped because the group is the only content of another pair, as in
                    ' "((a+b))", or sits between ⸨ ⸩ or { } that it does not contain. Also dropped
                    ' when it is a keep-character group, only a function, or a sqrt group not next
                    ' to "/".
                    If s2 = LP2 AndAlso s3 = RP2 Then
                        bKeepLeft = False
                    ElseIf Regex.IsMatch(sGroup, "^(○*\" + sKeepLP + "(.*)?\" + sKeepRP + "•*)$") Then
                        bKeepLeft = False
                    ElseIf m2aStartsGroup Then
                        bKeepLeft = False
                    ElseIf s2 = "⸨" AndAlso s3 = "⸩" AndAlso Regex.IsMatch(sGroup, "⸨|⸩") = False Then
                        bKeepLeft = False
                    ElseIf s2 = "{" AndAlso s3 = "}" AndAlso Regex.IsMatch(sGroup, "{|}") = False Then
                        bKeepLeft = False
                    ElseIf Regex.IsMatch(sGroup, "○sqrt\([^\)]+\)•") AndAlso s2 <> "/" AndAlso s3 <> "/" Then
                        bKeepLeft = False
                    Else
                        ' At the start, or after "=", and at the end, or before "=": a non-list
                        ' (or one containing "=") with no "/" outside an inner (…/…) group is
                        ' dropped, so "=(a+b)" becomes "=a+b".
                        If sBefore = "" OrElse "=○".IndexOf(s2) > -1 Then
                            If sAfter = "" OrElse "=•".IndexOf(s3) > -1 Then
                                If Not bAllIsCSV OrElse sGroup.IndexOf("=") > -1 Then
                                    If Regex.Replace(sGroup, "\([^/]+\/+[^\)]*\)", "").IndexOf("/") = -1 Then
                                        bKeepLeft = False : GoTo cn
                                    End If
                                Else
                                    Dim im7%
                                    For im7 = 0 To opMatches.Count - 1
                                        ' The loop stops at the first operator that is not a
                                        ' leading "-" and contains no , or /. If it never stops
                                        ' early, im7 equals the count and the list loses its
                                        ' brackets.
                                        If Not Regex.IsMatch(opMatches(im7).Value, "^-|[,/]") Then Exit For
                                    Next
                                    If im7 >= opMatches.Count Then bKeepLeft = False : GoTo cn
                                End If
                            End If
                        End If

                        If sOp.ToString().IndexOf(sGroup) > -1 Then
                            bKeepLeft = False
                        ElseIf bIsNum AndAlso Not bBeforeHasFn Then
                            bKeepLeft = False
                        ElseIf Regex.IsMatch(sGroup(1), "_|\^") AndAlso sGroup.Substring(1, sGroup.Length - 2).Replace("_", "").Replace("^", "").Length = 1 Then
                            bKeepLeft = False
                        ElseIf bIsOp AndAlso sGroup.Length = 3 Then
                            bKeepLeft = False
                        ElseIf s2 = sKeepLP AndAlso s3 = sKeepRP Then
                            bKeepLeft = False
                        ElseIf bAllIsCSV = False OrElse Regex.IsMatch(sGroup, "[^\({\[⸨]+[,:¶]") Then
                            If Regex.IsMatch(sGroup, "([\^/]•)$") Then
                                bKeepLeft = False
                            ElseIf s2 = "/" Then
                                If bGroupIsJustAFunction Then bKeepLeft = False
                            ElseIf s3 = "/" Then
                                If bGroupIsJustAFunction AndAlso Not bBeforeHasFn Then bKeepLeft = False
                            Else
                                ' A group between low-precedence neighbours such as + - = , ; or
                                ' brackets, with no "/" inside, is dropped. For example
                                ' "a+(b*c)-d" becomes "a+b*c-d".
                                If sBefore = "" OrElse Regex.IsMatch(s2, "[-−+±≅≆≇≈≉≊≌≍=○¶⸨⸩;,⏸>\<|\]\[{}▒]$") Then
                                    If sAfter = "" OrElse Regex.IsMatch(s3, "[-−+±≅≆≇≈≉≊≌≍=•¶⸨⸩⏸&>\<|;,\]\[{}\/]$") Then
                                        If sGroup.Contains("/") = False Then
                                            bKeepLeft = False : GoTo cn
                                        End If
                                    End If
                                End If
                                If Regex.IsMatch(s2, "[\/]$") AndAlso Regex.IsMatch(s3, "[-−+±≅≆≇≈≉≊≌≍=•¶⸨⸩|;,\]\[{}\/]$") Then
                                    bKeepLeft = False
                                ElseIf sGroup.StartsWith("(=") AndAlso Not Regex.IsMatch(sGroupOps, "[^!_]") Then
                                    bKeepLeft = False
                                ElseIf sBefore = "&nbsp;" Then
                                    bKeepLeft = False
                                ElseIf bIsOp AndAlso s3 = "^" Then
                                    If s2 = "_" OrElse bIsOpBeginsParam Then
                                        bKeepLeft = False
                                    End If
                                ElseIf s2 <> "^" OrElse bIsOp = False Then
                                    If s2 <> "_" OrElse (bIsOp = False AndAlso Not Regex.IsMatch(s3, "\p{L}")) Then
                                        If bAllIsCSV = False OrElse bBeforePunct = False Then
                                            If s2 <> "/" AndAlso s3 <> "/" Then
                                                ' A plain name not preceded by an operator, a
                                                ' function or a letter is dropped. For example
                                                ' "2(x)" becomes "2x".
                                                If Not Regex.IsMatch(s2, sOp) AndAlso bGroupIsJustAFunction Then
                                                    If bBeforeHasFn = False AndAlso bBeforePunct = False Then
                                                        bKeepLeft = False
                                                    End If
                                                ElseIf bGroupIsJustAFunction AndAlso Regex.IsMatch(s2, sOp) AndAlso Not bBeforeHasFn Then
                                                    bKeepLeft = False
                                                ElseIf Not bGroupIsAFunction OrElse Not bNextToLP_PRP OrElse bAllIsCSV Then
                                                    'sign is an operator that is being substituted (×⨯)
                                                    If Regex.IsMatch(s2, "[*×⊍⨰⨱⨴⨵⨶⨷⨻⫁⫂]") Then
                                                        If bIsOp = False OrElse bIsOpBeginsParam Then
                                                            If Regex.IsMatch(sAfter, "[-−+±∓=≅≆≇≈≉≊≌≍]|^$") Then
                                                                bKeepLeft = False : GoTo cn
                                                            End If
                                                        End If
                                                        If bIsOp AndAlso Not m2aExists AndAlso Not Regex.IsMatch(sGroupOps, "^['″‴^]$") Then GoTo cn
                                                    End If
                                                    If s3 <> "_" AndAlso Not bBeforeHasFn Then
                                                        If s2 <> ")" OrElse Regex.IsMatch(sGroupOps, "[-−+±∓=≅≆≇≈≉≊≌≍]") = False OrElse Regex.IsMatch(sGroup, "^[,;\|:]") Then
                                                            If Not Regex.IsMatch(s2, "[-−]") OrElse bIsOpBeginsParam Then
                                                                ' Groups whose operators are only ∂ or /, groups
                                                                ' after a word, groups before the keep opener and
                                                                ' groups containing "/" are kept. The rest are
                                                                ' dropped here.
                                                                If Regex.IsMatch(sGroupOps, "[^∂/]") = False OrElse Regex.IsMatch(sBefore, "(○*\w+)$") OrElse s3 = sKeepLP OrElse InStr(sGroup, "/") <> 0 Then
                                                                    GoTo cn
                                                                Else
                                                                    bKeepLeft = False : GoTo cn
                                                                End If
                                                            End If
                                                            If sGroupOps = "/" Then
                                                                Dim sParts = sGroup.Split("/")
                                                                If sParts.Length = 2 AndAlso sParts(0).StartsWith("(") AndAlso sParts(0).EndsWith(")") AndAlso sParts(1).StartsWith("(") AndAlso sParts(1).EndsWith(")") Then
                                                                    bKeepLeft = False : GoTo cn
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                    If m2aStartsGroup Then bKeepLeft = False
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
' Removes the group's ○ and • markers. After the opener is gone, the closer's slot is at
' Index+Length−2, which is where ")" goes back when the group is kept.
cn:
                    s = s.Remove(m.Index + m.Length - 1, 1)
                    s = s.Remove(m.Index, 1)
                    If bKeepLeft Then
                        s = s.Insert(m.Index + m.Length - 2, RP)
                        s = s.Insert(m.Index, LP)
                    End If

                End If
            Loop

            ' Markers never judged, such as those of an unbalanced pair, become plain parentheses
            ' again.
            s = s.Replace("○", "(").Replace("•", ")")
            If doBrackets Then
                If M1Cnt <> Regex.Matches(s, "[\(⸨\[]").Count - Regex.Matches(s, "[\)⸩\]]").Count Then
                    Throw New Exception("error parentheses do not match")
                End If
            End If

        Catch ex As Exception
        End Try
        ' The parser's "←" end sentinel becomes a space.
        Return s.Replace("←", " ")
    End Function

End Class
