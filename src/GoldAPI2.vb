' Parses VB or C# source text with a GOLD grammar read from a compiled grammar file, and reports
' where its regions, namespaces, classes and methods lie as SourceBlock records, adding runs of
' line comments when asked. GoldAPI2 keeps all of its state in shared fields. Callers set
' GrammarFile and CodeLanguage first; ParseContent then loads the grammar once through
' CreateParser, appends a sentinel region and drives the parser. On each reduction of a block
' rule, that rule's ParseControl turns token positions into character offsets. Results are read
' from ParseResult once ParseContent returns an empty error list.
Imports GoldParser
Imports System.IO

''' <summary>
''' One located block. All four offsets index into the parsed text: Begin1 is where the block starts
''' and End2 is where it ends.
''' </summary>
Public Class SourceBlock
    Implements IComparable
    Private _bnfname As String
    Private _itemname As String
    Private _parentname As String
    Private _begin1 As Int64
    Private _begin2 As Int64
    Private _end1 As Int64
    Private _end2 As Int64

    Public Sub New(ByVal rname As String, ByVal iname As String, ByVal pname As String, _
            ByVal p1 As Int64, ByVal p2 As Int64, ByVal p3 As Int64, ByVal p4 As Int64)
        _bnfname = rname
        _itemname = iname
        _parentname = pname
        _begin1 = p1
        _begin2 = p2
        _end1 = p3
        _end2 = p4
    End Sub

    ''' <summary>
    ''' Orders by Begin1 alone, so two blocks that start at the same offset compare equal whatever
    ''' their ends. obj must be a SourceBlock, or the cast throws.
    ''' </summary>
    Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        Dim oneloc As Int64 = Me.Begin1
        Dim twoloc As Int64 = (CType(obj, SourceBlock)).Begin1

        If oneloc < twoloc Then
            Return -1
        ElseIf oneloc > twoloc Then
            Return 1
        End If
        Return 0
    End Function

    Public ReadOnly Property BnfName() As String
        Get
            Return _bnfname
        End Get
    End Property
    Public ReadOnly Property ItemName() As String
        Get
            Return _itemname
        End Get
    End Property
    Public ReadOnly Property ParentName() As String
        Get
            Return _parentname
        End Get
    End Property

    Public ReadOnly Property Begin1() As Int64
        Get
            Return _begin1
        End Get
    End Property
    Public ReadOnly Property Begin2() As Int64
        Get
            Return _begin2
        End Get
    End Property
    Public ReadOnly Property End1() As Int64
        Get
            Return _end1
        End Get
    End Property
    Public ReadOnly Property End2() As Int64
        Get
            Return _end2
        End Get
    End Property

    ''' <summary>
    ''' The range is half-open: Begin1 counts as inside and End2 does not. IsInBlock uses the
    ''' opposite ends, strictly after Begin1 and up to End2 inclusive.
    ''' </summary>
    Public Function Contains(ByVal ptr As Int64) As Boolean
        If ptr >= Me.Begin1 AndAlso ptr < Me.End2 Then Return True
        Return False
    End Function

    Overrides Function ToString() As String
        Dim msg As String = Me.BnfName & " " & Me.ItemName
        ' The bracketed parent is left out when it is Nothing or empty. ParseContent always passes
        ' an empty parent.
        If Not Me.ParentName Is Nothing AndAlso Not Me.ParentName = "" Then
            msg = msg & " [" & Me.ParentName & "]"
        End If
        msg = msg & " (" & Me.Begin1 & " - " & Me.Begin2 & ")"
        msg = msg & " (" & Me.End1 & " - " & Me.End2 & ")"
        Return msg
    End Function

End Class

''' <summary>
''' Per-rule recipe for locating a block within the tokens of one grammar reduction. Each number is
''' a token code. 0 means unused. A positive n means the start offset of the first terminal found
''' scanning forward from the n-th token (1-based). A negative -n means the end offset of the first
''' trailer found scanning backward from the n-th token. Codes above 100 count from the end of the
''' list.
''' </summary>
Public Class ParseControl
    Private _b1 As Int64
    Private _b2 As Int64
    Private _e1 As Int64
    Private _e2 As Int64
    Private _item As Int64
    Private _param As Int64
    Private _bnf As String

    Public Sub New(ByVal bnf As String, ByVal b1 As Int64, ByVal b2 As Int64, ByVal e1 As Int64, ByVal e2 As Int64, ByVal item As Int64, ByVal param As Int64)
        _bnf = bnf
        _b1 = b1
        _b2 = b2
        _e1 = e1
        _e2 = e2
        _item = item
        _param = param
    End Sub

    Public ReadOnly Property BNF() As String
        Get
            Return _bnf
        End Get
    End Property

    Public ReadOnly Property Begin1() As Int64
        Get
            Return _b1
        End Get
    End Property
    ''' <summary>
    ''' Resolves the Begin1 code against a reduction's tokens; Begin2, End1 and End2 follow the same
    ''' steps. 0 comes back both for an unused code and when no token is found, so it cannot be told
    ''' apart from a real offset 0.
    ''' </summary>
    Public ReadOnly Property Begin1(ByVal tokenlist As ArrayList) As Int64
        Get
            If _b1 = 0 Then Return 0
            If _b1 > 0 Then
                Dim tok As XToken = Me.TerminalAtStart(tokenlist, _b1)
                If tok Is Nothing Then Return 0
                Return tok.Start
            End If
            Dim tok2 As XToken = TerminalAtEnd(tokenlist, -_b1)
            If tok2 Is Nothing Then Return 0
            ' A negative code gives the offset just past the trailer's text; for example, Start 40
            ' and Length 5 give 45.
            Return tok2.Start + tok2.Length
        End Get
    End Property


    Public ReadOnly Property Begin2() As Int64
        Get
            Return _b2
        End Get
    End Property
    Public ReadOnly Property Begin2(ByVal tokenlist As ArrayList) As Int64
        Get
            If _b2 = 0 Then Return 0
            If _b2 > 0 Then
                Dim tok As XToken = Me.TerminalAtStart(tokenlist, _b2)
                If tok Is Nothing Then Return 0
                Return tok.Start
            End If
            Dim tok2 As XToken = TerminalAtEnd(tokenlist, -_b2)
            If tok2 Is Nothing Then Return 0
            Return tok2.Start + tok2.Length
        End Get
    End Property

    Public ReadOnly Property End1() As Int64
        Get
            Return _e1
        End Get
    End Property
    Public ReadOnly Property End1(ByVal tokenlist As ArrayList) As Int64
        Get
            If _e1 = 0 Then Return 0
            If _e1 > 0 Then
                Dim tok As XToken = Me.TerminalAtStart(tokenlist, _e1)
                If tok Is Nothing Then Return 0
                Return tok.Start
            End If
            Dim tok2 As XToken = TerminalAtEnd(tokenlist, -_e1)
            If tok2 Is Nothing Then Return 0
            Return tok2.Start + tok2.Length
        End Get
    End Property


    Public ReadOnly Property End2() As Int64
        Get
            Return _e2
        End Get
    End Property
    Public ReadOnly Property End2(ByVal tokenlist As ArrayList) As Int64
        Get
            If _e2 = 0 Then Return 0
            If _e2 > 0 Then
                Dim tok As XToken = Me.TerminalAtStart(tokenlist, _e2)
                If tok Is Nothing Then Return 0
                Return tok.Start
            End If
            Dim tok2 As XToken = TerminalAtEnd(tokenlist, -_e2)
            If tok2 Is Nothing Then Return 0
            Return tok2.Start + tok2.Length
        End Get
    End Property

    Public ReadOnly Property Item() As Int64
        Get
            Return _item
        End Get
    End Property
    ''' <summary>
    ''' Returns the text of the chosen token, treating a lone line break as no name. xcontents must
    ''' be the same text the tokens were read from.
    ''' </summary>
    Public ReadOnly Property ItemName(ByVal tokenlist As ArrayList, ByVal xcontents As String) As String
        Get
            If _item = 0 Then Return ""
            Dim tok As XToken
            If _item > 0 Then
                tok = Me.TerminalAtStart(tokenlist, _item)
            Else
                tok = TerminalAtEnd(tokenlist, -_item)
            End If
            If tok Is Nothing Then Return ""
            Dim msg As String = xcontents.Substring(tok.Start, tok.Length)
            If IsNothing(msg) OrElse msg = vbCrLf OrElse msg = vbLf Then
                msg = ""
            ElseIf msg.IndexOf(""""c, 0, 1) = 0 AndAlso msg.IndexOf(""""c, msg.Length - 1) > 0 Then
                msg = msg.Substring(1, msg.Length - 2)
            End If
            Return msg
        End Get

    End Property
    Public ReadOnly Property Param() As Int64
        Get
            Return _param
        End Get
    End Property
    ''' <summary>
    ''' Resolves the Param code the same way as ItemName. Every table entry built in CreateParser
    ''' sets this code to 0, so for them it yields an empty string.
    ''' </summary>
    Public ReadOnly Property ParamName(ByVal tokenlist As ArrayList, ByVal xcontents As String) As String
        Get
            If _param = 0 Then Return ""
            Dim tok As XToken
            If _param > 0 Then
                tok = Me.TerminalAtStart(tokenlist, _param)
            Else
                tok = TerminalAtEnd(tokenlist, -_param)
            End If
            If tok Is Nothing Then Return ""
            Dim msg As String = xcontents.Substring(tok.Start, tok.Length)
            If IsNothing(msg) OrElse msg = vbCrLf OrElse msg = vbLf Then
                msg = ""
            ElseIf msg.IndexOf(""""c, 0, 1) = 0 AndAlso msg.IndexOf(""""c, msg.Length - 1) > 0 Then
                msg = msg.Substring(1, msg.Length - 2)
            End If
            Return msg
        End Get
    End Property

    ''' <summary>
    ''' Scans forward from the 1-based position idx and returns the first token whose GetTerminal
    ''' gives a token. Codes above 100 count from the end: with 10 tokens, 101 becomes 10 and 102
    ''' becomes 9, so the scan starts at the last or second-to-last entry.
    ''' </summary>
    Private Function TerminalAtStart(ByVal tokenlist As ArrayList, ByVal idx As Int64) As XToken
        Dim cnt As Int64 = tokenlist.Count
        If idx > 100 Then idx = cnt - (idx - 101)
        Dim i As Int64
        For i = idx - 1 To cnt - 1
            Dim tok As XToken = CType(tokenlist(CInt(i)), XToken)
            Dim term As XToken = tok.GetTerminal
            If Not term Is Nothing Then Return term
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Mirrors TerminalAtStart, but scans backward towards the first entry and returns the first
    ''' GetTrailer result. For example, the C# Class code -104 with 8 tokens maps to position 5, so
    ''' the scan begins at tokenlist(4).
    ''' </summary>
    Private Shared Function TerminalAtEnd(ByVal tokenlist As ArrayList, ByVal idx As Int64) As XToken
        Dim cnt As Int64 = tokenlist.Count
        If idx > 100 Then idx = cnt - (idx - 101)
        Dim i As Int64
        For i = idx - 1 To 0 Step -1
            Dim tok As XToken = CType(tokenlist(CInt(i)), XToken)
            Dim trailer As XToken = tok.GetTrailer
            If Not trailer Is Nothing Then Return trailer
        Next
        Return Nothing
    End Function
End Class

''' <summary>
''' Every member is shared, so all callers use one grammar, one parser, one language setting and one
''' result list.
''' </summary>
Public Class GoldAPI2
    ''' <summary>
    ''' Characters skipped at the start of a line before looking for the comment marker.
    ''' </summary>
    Private Shared _whiteSpace() As Char = {" "c, ControlChars.Tab}
    Private Shared _language As GoldAPI2.Language
    ''' <summary>
    ''' Set by CreateParser to the chosen language's line comment marker. AddCommentBlocks reads it,
    ''' so it only has a value after a grammar has loaded.
    ''' </summary>
    Private Shared LINE_COMMENT As String
    Private Shared _cgtfile As FileInfo
    Private Shared _grammar As Global.GoldParser.Grammar
    ''' <summary>
    ''' Sentinel region appended to every input. When it appears as the last block, the parser
    ''' closed every earlier block before the end.
    ''' </summary>
    Private Shared _terminationtest As String
    Private Shared _parser As Global.GoldParser.Parser
    ''' <summary>
    ''' Maps a rule name without angle brackets (Region, NameSpace, Class, Method) to its
    ''' ParseControl.
    ''' </summary>
    Private Shared _parseLocations As Hashtable
    ''' <summary>
    ''' Symbol names at which error recovery stops popping the parse stack; only the keys are used.
    ''' </summary>
    Private Shared _safetokens As Hashtable
    ''' <summary>
    ''' Holds the blocks of the most recent ParseContent call; it is replaced at the start of each
    ''' call.
    ''' </summary>
    Private Shared _result As ArrayList
    Public Shared TraceList As ArrayList
    Private Shared _logfile As FileInfo
    Private Shared _openlog As StreamWriter
    Private Shared _ignoreBlocks As ArrayList

    Public Enum Language
        VB = 2
        CSharp = 3
    End Enum


    ''' <summary>
    ''' Setting clears the current file first, so a path that is empty or does not exist leaves no
    ''' grammar file. A grammar that is already loaded stays in use until Reset.
    ''' </summary>
    Public Shared Property GrammarFile() As String
        Get
            If _cgtfile Is Nothing Then Return Nothing
            Return _cgtfile.FullName
        End Get
        Set(ByVal Value As String)
            _cgtfile = Nothing
            If Value = "" Then Exit Property
            Dim finf As New FileInfo(Value)
            If finf.Exists Then
                _cgtfile = finf
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only read when CreateParser loads the grammar, so it must be set before the first parse. Any
    ''' value other than VB or CSharp makes the load fail.
    ''' </summary>
    Public Shared Property CodeLanguage() As GoldAPI2.Language
        Get
            Return _language
        End Get

        Set(ByVal newval As GoldAPI2.Language)
            _language = newval
        End Set

    End Property

    Public Shared ReadOnly Property ParseResult() As ArrayList
        Get
            Return _result
        End Get
    End Property


    ''' <summary>
    ''' Clears the grammar, parser, language and log settings, and closes any open log writer. The
    ''' language tables, the sentinel text and the last results stay as they are; they are rebuilt
    ''' on the next load or parse.
    ''' </summary>
    Public Shared Sub Reset()
        _cgtfile = Nothing
        _grammar = Nothing
        _language = 0
        _parser = Nothing
        _parseLocations = Nothing
        _logfile = Nothing
        TraceList = New ArrayList
        If Not _openlog Is Nothing Then
            _openlog.Close()
            _openlog = Nothing
        End If
    End Sub


    ''' <summary>
    ''' Loads the grammar once. It returns True at once if a grammar is already loaded and False if
    ''' no grammar file is set; otherwise it reads the file and builds the language tables. Any
    ''' failure calls Reset, which also clears GrammarFile and CodeLanguage, so both must be set
    ''' again.
    ''' </summary>
    Private Shared Function CreateParser(ByVal trimflg As Boolean) As Boolean
        If _cgtfile Is Nothing Then
            Return False
        End If
        If Not _grammar Is Nothing Then
            Return True
        End If
        Dim fstream As FileStream = Nothing
        Try
            fstream = New FileStream(_cgtfile.FullName, FileMode.Open, FileAccess.Read, FileShare.Read)
            Dim breader As New BinaryReader(fstream)
            _grammar = New Global.GoldParser.Grammar(breader)

            Select Case _language
                Case Language.CSharp
                    _parseLocations = New Hashtable
                    ' Arguments are begin1, begin2, end1, end2, item and param. For example, the
                    ' C# Region starts at the first terminal from token 1, takes its name from
                    ' token 2, and ends after the trailer found back from token 5.
                    _parseLocations.Add("Region", New ParseControl("Region", 1, -2, 4, -5, 2, 0))
                    _parseLocations.Add("NameSpace", New ParseControl("NameSpace", 1, -4, 6, -7, 2, 0))
                    _parseLocations.Add("Class", New ParseControl("Class", 1, -104, 102, -101, 108, 0))
                    _parseLocations.Add("Method", New ParseControl("Method", 1, -6, 8, -9, -2, 0))

                    ' Written in the language's own region syntax, so the grammar reduces it as a
                    ' Region named TerminationTest.
                    _terminationtest = vbCrLf & "#region ""TerminationTest""" & vbCrLf & "#endregion" & vbCrLf & vbCrLf

                    ' On a syntax error, ResetSyntaxError pops the stack until one of these
                    ' symbols is on top.
                    _safetokens = New Hashtable
                    _safetokens.Add("LineRemaining", "")
                    _safetokens.Add("OpenGroup2", "")
                    _safetokens.Add("OpenGroup3", "")
                    _safetokens.Add("CloseGroup2", "")
                    _safetokens.Add("CloseGroup3", "")
                    _safetokens.Add("#region", "")
                    _safetokens.Add("#endregion", "")
                    _safetokens.Add("Region", "")
                    _safetokens.Add("NameSpace", "")
                    _safetokens.Add("Class", "")
                    _safetokens.Add("Method", "")
                    _safetokens.Add("ProgramItem", "")

                    LINE_COMMENT = "//"
                Case Language.VB
                    _parseLocations = New Hashtable
                    _parseLocations.Add("Region", New ParseControl("Region", 1, -3, 5, -6, 2, 0))
                    _parseLocations.Add("NameSpace", New ParseControl("NameSpace", 1, -3, 5, -7, 2, 0))
                    _parseLocations.Add("Class", New ParseControl("Class", 1, -7, 9, -11, 4, 0))
                    _parseLocations.Add("Method", New ParseControl("Method", 1, -105, 103, -101, 4, 0))

                    _terminationtest = vbCrLf & "#Region ""TerminationTest""" & vbCrLf & "#End Region" & vbCrLf & vbCrLf

                    _safetokens = New Hashtable
                    _safetokens.Add("NewLine", "")
                    _safetokens.Add("CodeLines", "")
                    _safetokens.Add("NL", "")
                    _safetokens.Add("ProgramItem", "")

                    LINE_COMMENT = "'"
                ' Any other language, including 0 after Reset, fails the load, and Reset also
                ' drops the grammar just read.
                Case Else
                    Reset()
                    Return False
            End Select

            _ignoreBlocks = New ArrayList
            _ignoreBlocks.Add("NameSpace")
            _ignoreBlocks.Add("Region")

        Catch ex As Exception
            Reset()
            Return False
        Finally
            ' Runs on every path, so the file is closed even after a failure.
            If Not fstream Is Nothing Then fstream.Close()
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Returns a list of error strings; an empty list means success, with the blocks in
    ''' ParseResult. Empty input also returns an empty list but leaves ParseResult empty. When
    ''' ignore is given, comment runs are added as well; ignore lists block names that do not hide a
    ''' comment.
    ''' </summary>
    Public Shared Function ParseContent(ByVal contents As String, _
        Optional ByVal ignore As ArrayList = Nothing, _
        Optional ByVal trimflg As Boolean = True) As ArrayList
        TraceList = New ArrayList
        Dim terminated As Boolean
        Dim errorhit As Boolean
        Dim rslt As Global.GoldParser.ParseMessage
        Dim errlst As New ArrayList
        _result = New ArrayList
        If contents = "" Or IsNothing(contents) Then
            Return errlst
        End If

        If _grammar Is Nothing AndAlso Not CreateParser(True) Then
            errlst.Add("Could not create parser")
            Return errlst
        End If
        ' Offsets refer to newcontents. They hold for contents too, because the sentinel is only
        ' appended at the end.
        Dim newcontents As String = contents & _terminationtest
        Dim reader As StringReader = New StringReader(newcontents)
        ' A new parser is built on each call, while the loaded grammar is reused.
        _parser = New Global.GoldParser.Parser(reader, _grammar)
        _parser.TrimReductions = trimflg

        terminated = False
        errorhit = False

        Do While Not terminated And Not errorhit
            Try
                rslt = _parser.Parse
            Catch ex As Exception
                errlst.Add("Parser failed at line " & _parser.LineNumber)
                reader.Close()
                Return errlst
            End Try
            Select Case rslt
                Case ParseMessage.CommentError
                    Dim sym As String = _parser.TokenSymbol.Name.ToLower
                    If sym = "eof" Then
                        errlst.Add("Unexpected EOF")
                        terminated = True
                    End If

                Case ParseMessage.Reduction
                    Dim rule As Global.GoldParser.Rule = _parser.ReductionRule
                    Dim bnfName As String = rule.Name
                    Select Case bnfName
                        ' Only these four rules produce blocks; every other reduction is passed
                        ' over.
                        Case "<Region>", "<NameSpace>", "<Class>", "<Method>"
                            ' For example, <Class> becomes Class, the key into _parseLocations.
                            bnfName = bnfName.Substring(1, bnfName.Length - 2)
                            Dim loc As ParseControl = CType(_parseLocations(bnfName), ParseControl)
                            Dim tokens As ArrayList = _parser.GetReductionTokens
                            Dim begin1 As Int64 = loc.Begin1(tokens)
                            Dim oname As String = loc.ItemName(tokens, newcontents)
                            Dim parent As String = ""
                            Dim begin2 As Int64 = loc.Begin2(tokens)
                            Dim end1 As Int64 = loc.End1(tokens)
                            Dim end2 As Int64 = loc.End2(tokens)

                            Dim sb As SourceBlock = New SourceBlock(bnfName, oname, parent, begin1, begin2, end1, end2)
                            _result.Add(sb)
                    End Select
                Case ParseMessage.Accept
                    terminated = True

                Case ParseMessage.SyntaxError, ParseMessage.IntellisenseError
                    ' An end of input that no rule takes stops the loop too, as in a comment.
                    If _parser.TokenSymbol.Name.ToLower = "eof" Then
                        errlst.Add("Unexpected EOF")
                        terminated = True
                    End If
                    ResetSyntaxError()

                ' Internal errors get the same stack recovery, without the end-of-input check.
                Case ParseMessage.InternalError
                    ResetSyntaxError()

                ' A lexical error is reported as CommentError and ends the loop.
                Case ParseMessage.LexicalError
                    errlst.Add("CommentError")
                    errorhit = True

                Case ParseMessage.TokenRead
                    'Just ignore - things are fine

                Case ParseMessage.NotLoadedError
                    errlst.Add("Internal error - this is really bad")
                    errorhit = True

            End Select

        Loop
        reader.Close()
        ' Reductions complete from inner to outer, and the sentinel follows all input at top
        ' level, so it comes last only when every earlier block was closed. Otherwise, for
        ' instance when an open block reduces after it, the error below is returned.
        If _result.Count > 0 Then
            Dim sb As SourceBlock = CType(_result(_result.Count - 1), SourceBlock)
            If sb.BnfName = "Region" And sb.ItemName = "TerminationTest" Then
                _result.Remove(sb)
                ' Errors recovered from during a successful parse go only into TraceList; the
                ' caller gets an empty list.
                AddtoTrace(errlst.Count & " errors discarded", errlst)
                'Got a valid result - now add the comments, then return the result

                If Not contents = "" And Not IsNothing(ignore) Then
                    AddCommentBlocks(contents, _result, ignore)
                End If
                'sort the results so that the outer-most blocks come
                'first and nested blocks come later.
                _result.Sort()
                Return New ArrayList
            Else
                errlst.Add("Parser closing block missing")
            End If
        Else
            errlst.Add("Parser has no results")
        End If
        AddtoTrace(errlst.Count & " errors reported", errlst)
        Return errlst
    End Function

    Private Shared Sub AddCommentBlocks(ByVal content As String, ByVal result As ArrayList, ByVal ignore As ArrayList)
        Dim curptr As Int32 = 0
        Dim commentptr As Int32 = -1
        Dim nextlinefeed As Int32 = -1
        Dim ignorecomments As Boolean
        Dim fullln As Boolean
        Dim lnfeedmax As Int32 = content.Length - 1
        Dim nextptr As Int32

        If content = "" Or IsNothing(content) Or IsNothing(ignore) Then Exit Sub

        ' Only an exact, case-sensitive "All" as the first entry keeps comments that lie inside
        ' blocks.
        ignorecomments = ignore.Count > 0 AndAlso StrComp(CStr(ignore(0)), "All", CompareMethod.Binary) = 0

        Do
            'Bypass all spaces and tabs
            nextptr = curptr
            Do While curptr < lnfeedmax AndAlso content.IndexOfAny(_whiteSpace, curptr, 1) >= 0
                curptr += 1
            Loop
            ' fullln is True when the line is not a comment line. Either too few characters remain
            ' for the marker, which also keeps IndexOf inside the string, or the marker is not at
            ' the first non-blank character.
            fullln = curptr > (lnfeedmax - LINE_COMMENT.Length) OrElse _
                    content.IndexOf(LINE_COMMENT, curptr, LINE_COMMENT.Length) < 0
            If Not fullln Then
                ' Only the first line of a run sets the start, so consecutive comment lines become
                ' one block that includes the first line's indentation.
                If commentptr < 0 Then commentptr = nextptr
            Else 'not continuation line
                If commentptr >= 0 Then
                    If ignorecomments OrElse Not IsInBlock(commentptr, result, ignore) Then
                        ' nextlinefeed still holds the previous line's line feed, so the block
                        ' ends where the current line begins. Example with the VB marker and
                        ' content x, LF, ' a, LF, yz, LF: the comment line starts at 2 and yz at
                        ' 6, giving Comment 2..6.
                        result.Add(New SourceBlock("Comment", "", "", commentptr, commentptr, nextlinefeed + 1, nextlinefeed + 1))
                    End If
                End If
                commentptr = -1
            End If
            ' Moves to the character after the next line feed, or to the last index when none is
            ' left, which ends the loop.
            nextlinefeed = content.IndexOf(vbLf, curptr)
            If nextlinefeed >= 0 Then
                curptr = nextlinefeed + 1
            Else
                curptr = lnfeedmax
            End If
        Loop Until nextlinefeed < 0 Or curptr >= lnfeedmax
        ' A run still open at the end is closed at the last character index.
        If commentptr >= 0 Then
            If ignorecomments OrElse Not IsInBlock(commentptr, result, ignore) Then
                result.Add(New SourceBlock("Comment", "", "", commentptr, commentptr, lnfeedmax, lnfeedmax))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True when location lies after the start and up to the end of some block in result
    ''' whose name is not in ignore. Comment blocks added earlier are also in result and are checked
    ''' the same way.
    ''' </summary>
    Public Shared Function IsInBlock(ByVal location As Int32, ByVal result As ArrayList, ByVal ignore As ArrayList) As Boolean
        For Each sb As SourceBlock In result
            If location > sb.Begin1 AndAlso location <= sb.End2 Then
                'we are assuming a comment can only be enclosed by one block
                If IsNothing(ignore) OrElse Not ignore.Contains(sb.BnfName) Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Nothing is traced when errlst is empty. Otherwise msg and each error go into one TraceList
    ''' entry, one per line.
    ''' </summary>
    Private Shared Sub AddtoTrace(ByVal msg As String, ByVal errlst As ArrayList)
        If errlst.Count > 0 Then
            Dim sb As New System.Text.StringBuilder(msg)
            Dim errmsg As String
            For Each errmsg In errlst
                sb.Append(ControlChars.CrLf & errmsg)
            Next
            TraceList.Add(sb.ToString)
        End If
    End Sub

    ''' <summary>
    ''' Drops pending input tokens, then pops the parse stack until the symbol on top has a name
    ''' listed in _safetokens or StackIndex falls below 1, so parsing resumes from a known
    ''' construct.
    ''' </summary>
    Private Shared Sub ResetSyntaxError()
        _parser.ClearInputTokens()
        Dim symbol As Global.GoldParser.Symbol = _parser.PeekToken()
        Do While _parser.StackIndex >= 1
            If _safetokens.Contains(symbol.Name) Then
                Return
            End If
            _parser.PopToken()
            symbol = _parser.PeekToken()
        Loop
    End Sub

    ''' <summary>
    ''' As with GrammarFile, only an existing file is kept, and setting the property closes any open
    ''' writer.
    ''' </summary>
    Public Shared Property LogFile() As String
        Get
            If _logfile Is Nothing Then Return Nothing
            Return _logfile.FullName
        End Get
        Set(ByVal Value As String)
            _logfile = Nothing
            If Not _openlog Is Nothing Then _openlog.Close()
            If Value = "" Then Exit Property
            Dim finf As New FileInfo(Value)
            If finf.Exists Then
                _logfile = finf
            End If
        End Set
    End Property

    ''' <summary>
    ''' Opens the log for appending, writes a separator line and the text, then closes it again on
    ''' each call. Nothing is written when no log file is set or the file no longer exists; the file
    ''' is never created here.
    ''' </summary>
    Public Shared Sub LogResult(ByVal rslt As String)
        If _logfile Is Nothing Then Exit Sub
        If Not _logfile.Exists Then Exit Sub
        _openlog = File.AppendText(_logfile.FullName)
        _openlog.WriteLine("-------------------------------")
        _openlog.WriteLine(rslt)
        _openlog.Flush()
        _openlog.Close()
    End Sub
End Class
