Imports System.IO


''' <summary>
''' Turns free-text search input into a SQL condition. SQLClause runs the text through a chain of
''' string passes, splits it into a token array of words, parentheses and AND/OR/NOT codes, prunes
''' that array again and again, then writes one LIKE test per word. Settings and per-call results
''' all live in instance fields, and each call overwrites them. Setters such as DatabaseBrand,
''' AddLeadingAndTrailingSpaces and SQLFieldName act when they are called, so the order in which a
''' caller sets them changes the result.
''' </summary>
Public Class GoHookClass

#Region " Private Globals"

    Private sVersion As String = "1.1.14 30Jan2013"
    ''' <summary>
    ''' bPaidForProductKey and bTestProductKey are only set true together, by a ProductKey value
    ''' whose hash matches. Unless both are true, IsValidProductKey cuts every input to its first
    ''' UNREGISTERED_MAX_WORDS words.
    ''' </summary>
    Private bPaidForProductKey As Boolean = False
    Private bTestProductKey As Boolean = False
    Private Const PRODUCT_KEY_HASH As String = "AF391539EE8B310C7D60936A0696A10EA08D19091A8DAF7BFA08D4DBC7FA3E5D"
    Private Const UNREGISTERED_MAX_WORDS As Integer = 5

    ''' <summary>
    ''' MAXIMUM_ALLOWED_TOKENS caps what MaximumInputWords accepts. iMaxTokens is the limit at which
    ''' FillTokenArray stops reading, so text beyond it is dropped without any signal.
    ''' </summary>
    Private Const MAXIMUM_ALLOWED_TOKENS As Integer = 2048
    Private iMaxTokens As Integer = MAXIMUM_ALLOWED_TOKENS
    ''' <summary>
    ''' Holds the zero-based index of the last token, not a count. -1 means no tokens, which is why
    ''' TokenCount and the log add one.
    ''' </summary>
    Private iTokenCount As Integer
    Private iWordCount As Integer
    Private iLogFileLevel As Integer = 0
    ''' <summary>
    ''' Text of the last log entry. It is only refreshed while logging is enabled, and
    ''' GetGoHookDetailsHTML reads it.
    ''' </summary>
    Private sGoHookDetails As String
    ''' <summary>
    ''' Starts at 0, which is DatabaseTypes.IndexingServices. Until DatabaseBrand is set, the field
    ''' name is blanked and words are wrapped in double quotes instead of LIKE patterns.
    ''' </summary>
    Private iDatabaseBrand As Integer = 0

    ''' <summary>
    ''' sInputStringRaw is the input after word truncation; sInputStringScrubbed is the text after
    ''' ScrubInputFinal. HasInputLineHasChanged1 compares the two.
    ''' </summary>
    Private sInputStringRaw As String
    Private sInputStringScrubbed As String

    ''' <summary>
    ''' Dotted token list built by GetTokenArrayString; only the log reads it.
    ''' </summary>
    Private sFinalTokens As String

    ''' <summary>
    ''' Both are set by AllRowsCharacter. When the scrubbed input is exactly that one character,
    ''' SQLClause skips parsing and returns the command prefix cut just before WHERE.
    ''' </summary>
    Private sAllRowsCharacter As String = ""
    Private bAllRowsCharacter As Boolean = False

    ''' <summary>
    ''' SQLClause searches sCommandPrefix for this text without regard to case. Because of the
    ''' leading space, the match lands on that space, so Left$ up to the match position keeps the
    ''' space and drops WHERE and everything after it.
    ''' </summary>
    Private Const WHERE_CLAUSE As String = " WHERE"
    ''' <summary>
    ''' Parsed as a second query when the first one yields no clause. SQLClause empties it during
    ''' that nested call so the nested call cannot recurse again.
    ''' </summary>
    Private sDefaultSearchWord As String = ""
    ''' <summary>
    ''' bSQLClauseHasChars backs HasInputCharacters. bMajorInputProblem is set when no word survives
    ''' or the default phrase was used. The paren and quote flags record changes made by
    ''' CheckTokenArrayParens and ConvertDoubleQuotes.
    ''' </summary>
    Private bSQLClauseHasChars As Boolean = False
    Private bMajorInputProblem As Boolean = False
    Private bInputParensChanged As Boolean = False
    Private bInputQuotesChanged As Boolean = False
    ''' <summary>
    ''' These wrap a non-empty clause. Their setters make sure a space separates them from the
    ''' clause.
    ''' </summary>
    Private sCommandPrefix As String = ""
    Private sCommandSuffix As String = ""

    ''' <summary>
    ''' A word W becomes  LIKE '%W%' , a substring match. AddLeadingAndTrailingSpaces adds a space
    ''' inside each % so only whole words match.
    ''' </summary>
    Private Const LIKE_PREFIX_NOSPACE As String = " LIKE '%"
    Private Const LIKE_SUFFIX_NOSPACE As String = "%' "

    Private sSQLDataPrefix As String = LIKE_PREFIX_NOSPACE
    Private sSQLDataSuffix As String = LIKE_SUFFIX_NOSPACE
    ''' <summary>
    ''' SQL expression written before each LIKE, built by ParseFieldNames from the SQLFieldName
    ''' list.
    ''' </summary>
    Private sFieldName As String
    ''' <summary>
    ''' ParseFieldNames reads this when SQLFieldName is set, so AddLeadingAndTrailingSpaces must be
    ''' set before SQLFieldName for the field expression to get its padding.
    ''' </summary>
    Private bAddLeadingTrailingSpaces As Boolean = False
    ''' <summary>
    ''' When true, FillTokenArray upper-cases every token before matching it. Lower-case and, or and
    ''' not then act as operators, and ordinary words also reach the clause in upper case.
    ''' </summary>
    Private bIgnoreCaseInLogicals As Boolean = False

    ''' <summary>
    ''' Pads the field expression with a space on each side using + concatenation; DatabaseBrand
    ''' swaps in the || form for MySQL, SQLite and Oracle. Characters from the fourth one on are the
    ''' bare operator, + or ||, which ParseFieldNames uses to join several fields.
    ''' </summary>
    Private Const FIELD_NAME_PREFIX As String = "' '+"
    Private Const FIELD_NAME_SUFFIX As String = "+' '"
    Private sFieldNamePrefix As String = FIELD_NAME_PREFIX
    Private sFieldNameSuffix As String = FIELD_NAME_SUFFIX

    ''' <summary>
    ''' Slots run from 0 to MAX_STOP_WORDS. GetStopWords fills at most up to MAX_STOP_WORDS - 1, so
    ''' the top slot stays empty and always ends IsStopWord's scan.
    ''' </summary>
    Private Const MAX_STOP_WORDS As Integer = 1024
    Private aStopWordsRead(MAX_STOP_WORDS) As String
    ''' <summary>
    ''' GetStopWordsFile uses this path when none is passed. sStopWordFile records the path last
    ''' used, for the log.
    ''' </summary>
    Private Const STOP_WORD_FILE As String = "C:\Windows\System32\NOISE.DAT"
    Private sStopWordFile As String = STOP_WORD_FILE
    ''' <summary>
    ''' Each row holds a misspelled word in SpellingColumns.Misspelled and its replacement in
    ''' CorrectSpelling, both lower case. The first row with an empty misspelled entry ends
    ''' SpellCheck1Word's scan. MAX_SPELLING_WORDS also sizes the token array in SQLClause.
    ''' </summary>
    Private Const MAX_SPELLING_WORDS As Integer = 4096
    Private aSpellingWordsRead(MAX_SPELLING_WORDS + 1, 2) As String
    Private SPELLING_WORD_FILE As String = "SPELLING.DAT"
    Private sSpellingWordFile As String = SPELLING_WORD_FILE

    ''' <summary>
    ''' Per-call results, which SQLClause resets at the start. FillTokenArray adds each dropped stop
    ''' word to the list, and SpellCheck1Word counts replacements.
    ''' </summary>
    Private aStopWordsFound As New ArrayList
    Private iFoundStopWords As Integer = 0
    Private iChangedSpellingWords As Integer = 0

    ''' <summary>
    ''' Number of underscore variants ConvertAsterisks writes for each wildcard word. 0 turns
    ''' expansion off, and MaximumAsteriskExpansion only accepts values from 1 to
    ''' MAX_ASTERISK_EXPANSION.
    ''' </summary>
    Private Const MAX_ASTERISK_EXPANSION As Integer = 12
    Private iMaxAsteriskExpansion As Integer = 0

    ''' <summary>
    ''' Only the log reads these two values.
    ''' </summary>
    Private sRemoteAddress As String
    Private lTotalDBRecords As Long

#End Region

#Region " Private Code Constants"

    ''' <summary>
    ''' Values CountAsterisks stores in the BeginOrEnd column: BEGIN for *word and END for word*.
    ''' </summary>
    Private Const ASTERISK_BEGIN_WORD As Integer = -1
    Private Const ASTERISK_END_WORD As Integer = 64

    Private Const vbComma As Char = ","c

    ''' <summary>
    ''' Directory that the default spelling file and both log file names are appended to.
    ''' </summary>
    Private sCurrentDir As String = System.AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' Limits: at most three a..b number ranges are expanded, and each bound may have at most 18
    ''' digits so it fits a Long. At most 43 wildcard words are expanded. CountParens reports
    ''' TOO_MANY_PARENS only when both left and right counts reach MAX_PARENS.
    ''' </summary>
    Private Const MAX_NUMBER_RANGES_IN_QUERY As Integer = 3
    Private Const MAX_VALUE_LENGTH_NUMBER_RANGES As Integer = 18
    Private Const MAX_NUMBER_ASTERISK_WORDS As Integer = 43
    Private Const MAX_PARENS As Integer = 25
    Private Const TOO_MANY_PARENS As Integer = -99

    ''' <summary>
    ''' Character sets indexed by FilterChars; ALLOWABLE_CHARS_ALL sits at index 0 and has no enum
    ''' name. Normal is the default whitelist for ScrubInputInitial. CharsOnly (letters, digits,
    ''' space) drives IsSimpleWord and IsCharacter. FinalScrubExceptions extends CharsOnly inside
    ''' ScrubInputFinal.
    ''' </summary>
    Private Const ALLOWABLE_CHARS_ALL As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz ()+-" _
        & "0123456789|_*';:`!@#$^=/\~&?<>{}[],." & DOUBLE_QUOTE & Chr(1)
    Private Const ALLOWABLE_CHARS_NORMAL As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz" _
        & "0123456789 ()*-." & DOUBLE_QUOTE
    Private Const ALLOWABLE_CHARS_ONLY As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz" _
        & "0123456789 "
    Private Const ALLOWABLE_NUMBERS_ONLY As String = "0123456789"
    Private Const FINAL_SCRUB_EXCEPTIONS As String = "*_-+'" & DOUBLE_QUOTE & Chr(1)
    ''' <summary>
    ''' ScrubWord removes each of these characters from inside every word token.
    ''' </summary>
    Private Const DISALLOWED_WORD_CHARS As String = "()*-." & DOUBLE_QUOTE

    Private aFilterChars() As String = {ALLOWABLE_CHARS_ALL, ALLOWABLE_CHARS_NORMAL, ALLOWABLE_CHARS_ONLY, _
                                        ALLOWABLE_NUMBERS_ONLY, FINAL_SCRUB_EXCEPTIONS}
    ''' <summary>
    ''' Whitelist applied by ScrubInputInitial; AllowableInputCharacters replaces it.
    ''' </summary>
    Private sAllowableCharacters As String = aFilterChars(FilterChars.Normal)

    Private Const SINGLE_QUOTE As String = "'"
    Private Const DOUBLE_QUOTE_34 As Integer = 34
    Private Const DOUBLE_QUOTE As String = Chr(DOUBLE_QUOTE_34)
    Private Const LEFT_PAREN As String = "("
    Private Const RIGHT_PAREN As String = ")"
    Private Const ASTERISK As String = "*"
    Private Const PLUS_SIGN As String = "+"
    Private Const HYPHEN As String = "-"
    Private Const DECIMAL_POINT As String = "."
    Private Const UNDER_SCORE As String = "_"
    Private Const OR_BAR As String = "|"

    ''' <summary>
    ''' Control characters 1 to 6 act as in-string placeholders: Chr(1) after a backslash for
    ''' escaped quotes, Chr(2) in IsAllMatch, Chr(3) in InsertANDs and Chr(4) as the tokenizer's end
    ''' marker. ScrubLowerASCII strips the whole range before the passes that insert them, so user
    ''' text cannot collide with them.
    ''' </summary>
    Private Const MIN_LOWER_ASCII_CHAR As Integer = 1
    Private Const TEMP_DOUBLE_QUOTE As Integer = 1
    Private Const TEMP_ASCII_CHAR As Integer = 2
    Private Const QUOTE_SPACE_FILL_CHAR As Integer = 3
    Private Const END_CHAR As Integer = 4
    Private Const EXTRA_QQ0 As Integer = 5
    Private Const EXTRA_QQ1 As Integer = 6
    Private Const MAX_LOWER_ASCII_CHAR As Integer = 6

#End Region

#Region " Main Routine"

    'SQL Injection cleansing method

    Public Function SQLClause(ByVal sInputString As String) As String

#Region " Definitions"

        Dim bConsolidate As Boolean
        Dim bCheck As Boolean
        Dim bExitNow As Boolean
        Dim iWhereClause As Integer
        Dim sClause As String
        Dim sDefaultPhrase As String
        ' Token array. Column TokenColumns.ActualText holds the text and TokenColumns.Token holds
        ' the Tokens code as a string. Rows run up to MAX_SPELLING_WORDS, far above iMaxTokens, so
        ' the +1 and +2 look-aheads in CheckTokenArray find NULEntry rows instead of running off
        ' the array.
        Dim sArray(MAX_SPELLING_WORDS, 1) As String

#End Region

#Region ""

        sClause = ""
        bExitNow = False
        ' Truncation happens first, so sInputStringRaw and everything after it see the shortened
        ' text.
        sInputString = IsValidProductKey(sInputString, bPaidForProductKey, bTestProductKey)
        sInputStringRaw = sInputString
        sInputStringScrubbed = sInputString
        ' Per-call state is cleared here. The nested default-phrase call clears it again.
        iFoundStopWords = 0
        aStopWordsFound.Clear()
        iChangedSpellingWords = 0
        bMajorInputProblem = False
        bInputParensChanged = False
        bInputQuotesChanged = False

        ' With no field name set, the code falls back to DefaultField. Under IndexingServices the
        ' setter blanks it again, so this branch runs on every call.
        If Len(sFieldName) < 1 Then
            SQLFieldName = "DefaultField"
        End If

        ' Whitelist filtering comes first, so every later pass only sees characters from
        ' sAllowableCharacters plus whatever the passes themselves insert.
        sInputString = ScrubInputInitial(sInputString)

        If sInputString.Length > 0 Then

            ' The all-rows test compares against the filtered, trimmed text, so surrounding spaces
            ' do not prevent a match.
            If bAllRowsCharacter = True And sInputString.Length = 1 And sInputString = _
                sAllRowsCharacter Then : bExitNow = True : End If

            If bExitNow = False Then

                ' ResetArray sets every row to NULEntry, which CountTotalTokens and the
                ' look-aheads depend on.
                ResetArray(sArray)
                ' Input made only of letters, digits and spaces skips the punctuation passes,
                ' because none of them would change it.
                If IsSimpleWord(sInputString) = False Then

                    ' Order matters. Quotes are converted first because later passes track whether
                    ' they are inside a double-quoted phrase. ExpandNumberRanges runs before
                    ' ConvertORs because it joins its alternatives with |. ConvertAsterisks runs
                    ' before ConvertNOTs because it consumes a leading hyphen on a wildcard word
                    ' itself.
                    sInputString = ScrubLowerASCII(sInputString)
                    sInputString = ConvertSingleQuotes(sInputString)
                    sInputString = ConvertDoubleQuotes(sInputString, iDatabaseBrand)
                    sInputString = SpaceOutParens(sInputString)
                    sInputString = ExpandNumberRanges(sInputString)
                    sInputString = ConvertAsterisks(sInputString)
                    sInputString = ConvertNOTs(sInputString)
                    sInputString = ConvertORs(sInputString)
                    sInputString = ConvertPlusSigns(sInputString)

                End If

                ' An operator word at the very start or end is lower-cased, so with
                ' IgnoreCaseInLogicals off it is read as an ordinary word instead of a dangling
                ' operator.
                sInputString = ConvertLeadingTrailingANDORNOT(sInputString)
                sInputString = ScrubInputFinal(sInputString)
                sInputStringScrubbed = sInputString

                If Len(sInputString) > 0 Then

                    ' Every space outside quotes becomes an AND, so cat dog becomes cat AND dog.
                    ' Explicit OR and NOT then sit between ANDs, which CheckTokenArray prunes.
                    sInputString = InsertANDs(sInputString)
                    ' Returns the index of the last filled row, or -1 when no token was stored.
                    iTokenCount = FillTokenArray(sInputString, sArray, iMaxTokens)

                    If (iTokenCount >= 0) Then

                        bConsolidate = True
                        bCheck = True

                        ' Pruning repeats until a full round drops nothing. Each check pass only
                        ' marks rows with skip codes, ConsolidateTokenArray removes them, and
                        ' removal can bring new pairs together. For example, a OR NOT b loses its
                        ' NOT only on a second round, after the ANDs around OR are gone.
                        While bConsolidate = True Or bCheck = True
                            CheckTokenArrayParens(sArray, iTokenCount)
                            bCheck = ConsolidateTokenArray(sArray, iTokenCount)
                            CheckTokenArray(sArray, iTokenCount)
                            bConsolidate = ConsolidateTokenArray(sArray, iTokenCount)
                        End While

                        ' Recounted because pruning and paren insertion change the number of rows.
                        iTokenCount = CountTotalTokens(sArray)

                    End If

                    iWordCount = CountWordTokens(sArray)
                    sFinalTokens = GetTokenArrayString(sArray)

                    ' A clause is built only if at least one Word row remains. Otherwise the call
                    ' is flagged as a major input problem and continues with an empty clause.
                    If (iTokenCount >= 0) And (iWordCount > 0) Then
                        sClause = BuildSQLClause(sArray, iTokenCount, sFieldName)
                    Else
                        If (iFoundStopWords > 0) Then
                            sInputString = Me.sDefaultSearchWord
                        Else
                            sInputString = sInputStringRaw & Space(1) & Me.sDefaultSearchWord
                        End If

                        bMajorInputProblem = True
                    End If

                End If

            End If                              'All Rows Character

        End If                                  'Input string = ""

        If bExitNow = False Then

            ' An empty clause here also covers input that scrubbing emptied completely.
            bSQLClauseHasChars = (Not (Len(sClause) = 0))

            If bSQLClauseHasChars = True Then
                sClause = sCommandPrefix & sClause & sCommandSuffix
            Else
                ' With an empty result and a default phrase, SQLClause calls itself on the phrase,
                ' then restores the phrase. The nested call already wraps its clause in prefix and
                ' suffix, resets the per-call fields and writes its own log entry. Properties read
                ' afterwards therefore describe the default phrase, except that bMajorInputProblem
                ' is forced to true.
                If sDefaultSearchWord.Length > 0 Then
                    sDefaultPhrase = sDefaultSearchWord
                    sDefaultSearchWord = ""                                 'The default phrase is searched once
                    sClause = SQLClause(sDefaultPhrase)
                    sDefaultSearchWord = sDefaultPhrase
                    bSQLClauseHasChars = (Len(sClause) > 0)
                    bMajorInputProblem = True
                End If
            End If
        Else

            ' Example: the prefix SELECT * FROM T WHERE gives InStr 16, so the result is SELECT *
            ' FROM T followed by the suffix. A match at position 10 or earlier counts as not found
            ' and produces the message below.
            iWhereClause = InStr(sCommandPrefix, WHERE_CLAUSE, CompareMethod.Text)

            If iWhereClause > 10 Then
                sClause = Left$(sCommandPrefix, iWhereClause) & sClause & sCommandSuffix
                bSQLClauseHasChars = True
            Else
                sClause = "WHERE clause not found in GoHook CommandPrefix property"
                bSQLClauseHasChars = False
            End If
        End If

        ' Under IndexingServices the leading space that BuildSQLClause starts with and the
        ' trailing spaces are trimmed off.
        If iDatabaseBrand = DatabaseTypes.IndexingServices Then
            sClause = Trim(sClause)
        End If

        ' Called on every path. WriteLogFile itself checks the logging level.
        WriteLogFile(sClause)

        SQLClause = sClause

#End Region

    End Function

#End Region

#Region " OBJECT PROPERTY ROUTINES"



#Region " Property 1: -  Version"

    Public ReadOnly Property Version() As String

        Get

            Version = sVersion

        End Get

    End Property

#End Region


#Region " Property 2:  -  ProductKey"

    ''' <summary>
    ''' Both flags are cleared before the check, so a wrong key also revokes an earlier correct one.
    ''' ValidateProductKeyCode sets bPaidForProductKey through its ByRef argument.
    ''' </summary>
    Public WriteOnly Property ProductKey() As String

        Set(ByVal value As String)

            bPaidForProductKey = False
            bTestProductKey = False

            If ValidateProductKeyCode(value, bPaidForProductKey) = True Then
                bTestProductKey = True
            End If

        End Set

    End Property

#End Region


#Region " Property 3: -  MaximumInputWords"

    ''' <summary>
    ''' Values above MAXIMUM_ALLOWED_TOKENS are clamped. Zero or negative values are stored as
    ''' given; FillTokenArray then reads no token and no clause is built.
    ''' </summary>
    Public WriteOnly Property MaximumInputWords() As Integer

        Set(ByVal value As Integer)

            If value <= MAXIMUM_ALLOWED_TOKENS Then
                iMaxTokens = value
            Else : iMaxTokens = MAXIMUM_ALLOWED_TOKENS : End If

        End Set

    End Property

#End Region


#Region " Property 4: -  TokenCount"

    Public ReadOnly Property TokenCount() As Integer

        Get
            TokenCount = iTokenCount + 1
        End Get

    End Property

#End Region


#Region " Property 5: -  DatabaseBrand"

    ''' <summary>
    ''' Values above MaximumDBTypes (Oracle) are ignored and the old brand stays. The ||
    ''' concatenation form is set for MySQL, SQLite and Oracle; other brands keep whatever prefix
    ''' and suffix are already in place. SQLFieldName must be set afterwards to rebuild the field
    ''' expression.
    ''' </summary>
    Public Property DatabaseBrand() As Integer

        Get
            DatabaseBrand = iDatabaseBrand
        End Get

        Set(ByVal value As Integer)

            If value <= DatabaseTypes.MaximumDBTypes Then
                iDatabaseBrand = value

                Select Case value
                    Case DatabaseTypes.MySQL, DatabaseTypes.SQLite, DatabaseTypes.Oracle
                        sFieldNamePrefix = "' '||"
                        sFieldNameSuffix = "||' '"
                    Case Else
                End Select
            End If
        End Set

    End Property

#End Region


#Region " Property 6: -  AllRowsCharacter"

    Public WriteOnly Property AllRowsCharacter() As String

        Set(ByVal value As String)

            ' Only the first non-space character is kept. The flag is set even for an empty value,
            ' which can then never equal a one-character input.
            sAllRowsCharacter = Left$(Trim(value), 1)
            bAllRowsCharacter = True

        End Set

    End Property


#End Region


#Region " Property 7: -  WordCount (Search Word Count)"

    Public ReadOnly Property WordCount() As Integer

        Get

            WordCount = iWordCount

        End Get

    End Property

#End Region


#Region " Property 8: -  AddLeadingAndTrailingSpaces"

    Public WriteOnly Property AddLeadingAndTrailingSpaces() As Boolean

        Set(ByVal value As Boolean)

            ' Both data strings are rebuilt from the LIKE constants; true gives LIKE '% cat %' for
            ' cat. This overwrites any earlier SQLDataPrefix or SQLDataSuffix value. Set it before
            ' SQLFieldName so the field expression gets matching padding.
            bAddLeadingTrailingSpaces = value

            If bAddLeadingTrailingSpaces = False Then
                sSQLDataPrefix = LIKE_PREFIX_NOSPACE
                sSQLDataSuffix = LIKE_SUFFIX_NOSPACE
            Else
                sSQLDataPrefix = LIKE_PREFIX_NOSPACE & Space(1)
                sSQLDataSuffix = Space(1) & LIKE_SUFFIX_NOSPACE
            End If

        End Set

    End Property

#End Region


#Region " Property 9: -  IgnoreCaseInLogicals"

    Public WriteOnly Property IgnoreCaseInLogicals() As Boolean

        Set(ByVal value As Boolean)

            bIgnoreCaseInLogicals = value

        End Set

    End Property

#End Region


#Region " Property 10: LogFileLevel"

    Public WriteOnly Property LogFileLevel() As Integer

        Set(ByVal value As Integer)

            ' Out-of-range values turn logging off. Values between the named levels, such as 2 or
            ' 4, are accepted and behave like the named level below them in WriteLogFile.
            If value >= LoggingLevel.Disable And value <= LoggingLevel.Maximum Then
                iLogFileLevel = value
            Else
                iLogFileLevel = LoggingLevel.Disable
            End If

        End Set

    End Property

#End Region


#Region " Property 11: LogGoHookDetails"

    Public ReadOnly Property GetGoHookDetailsHTML() As String

        Get

            Dim sTempString As String
            ' The text is HTML-encoded first so the inserted <br/> and &nbsp; are not escaped.
            ' Spaces are replaced after encoding so the log's column layout survives in HTML.
            sTempString = Replace(WebUtility.HtmlEncode(sGoHookDetails), vbCrLf, "<br/>")
            sTempString = Replace(sTempString, Space(1), "&nbsp;")

            GetGoHookDetailsHTML = sTempString
        End Get

    End Property

#End Region


#Region " Property 12: - LogRemoteIPAddress"

    Public WriteOnly Property LogRemoteIPAddress() As String

        Set(ByVal value As String)
            sRemoteAddress = value
        End Set

    End Property

#End Region


#Region " Property 13: - LogTotalDBRecords"

    Public WriteOnly Property LogTotalDBRecords() As Long

        Set(ByVal value As Long)
            lTotalDBRecords = value
        End Set

    End Property

#End Region


#Region " Property 14: - SQLFieldName"

    Public WriteOnly Property SQLFieldName() As String

        Set(ByVal value As String)

            ' The comma-separated column list is discarded under IndexingServices, leaving an
            ' empty field expression. Otherwise the expression is built now from the current brand
            ' and padding settings.
            If iDatabaseBrand = DatabaseTypes.IndexingServices Then
                value = ""
            End If

            sFieldName = ParseFieldNames(value, bAddLeadingTrailingSpaces)

        End Set

    End Property

#End Region


#Region " Property 15: -  AllowableInputCharacters"

    Public Property AllowableInputCharacters() As String

        Get
            AllowableInputCharacters = sAllowableCharacters
        End Get

        Set(ByVal value As String)
            ' Any character not in this string is deleted from the input by ScrubInputInitial, so
            ' an empty value deletes all input.
            sAllowableCharacters = value
        End Set

    End Property

#End Region


#Region " Property 16: -  DefaultSearchPhrase"

    Public Property DefaultSearchPhrase() As String

        Get
            DefaultSearchPhrase = sDefaultSearchWord
        End Get

        Set(ByVal value As String)
            sDefaultSearchWord = Trim(value)
        End Set

    End Property

#End Region


#Region " Property 17: -  GetSpellingFile"

    ''' <summary>
    ''' Reads misspelled,correct pairs, one per line, into aSpellingWordsRead from row 0, up to
    ''' MAX_SPELLING_WORDS - 1 entries. Lines that Get2SpellingWords rejects are skipped and not
    ''' counted. With no path given it reads SPELLING.DAT in the application base directory. A
    ''' missing file loads nothing and returns a count of 0.
    ''' </summary>
    Public Sub GetSpellingFile(Optional ByVal strSpellingWordsFile As String = "", _
                                   Optional ByRef iSpellingCount As Integer = 0)

#Region " Definitions"

        Dim iFile As Integer
        Dim iSpellingWordCount As Integer

#End Region

#Region ""

        Dim sMisspelledWord As String
        Dim sCorrectSpelledWord As String

        iSpellingWordCount = 0                                                                                          'Word count for spelling array
        ' FreeFile supplies an unused file number for the FileOpen calls below.
        iFile = FreeFile()
        sMisspelledWord = ""
        sCorrectSpelledWord = ""

        If Len(strSpellingWordsFile) < 1 Then
            strSpellingWordsFile = sCurrentDir & SPELLING_WORD_FILE
        End If

        sSpellingWordFile = strSpellingWordsFile

        If File.Exists(strSpellingWordsFile) Then

            FileOpen(iFile, strSpellingWordsFile, OpenMode.Input, OpenAccess.Read, OpenShare.Shared)

            While (Not EOF(iFile)) And (iSpellingWordCount < MAX_SPELLING_WORDS - 1)

                Dim sInputLine As String = Trim(LineInput(iFile))
                If Len(sInputLine) > 0 AndAlso Get2SpellingWords(sInputLine, sMisspelledWord, sCorrectSpelledWord) Then
                    aSpellingWordsRead(iSpellingWordCount, SpellingColumns.Misspelled) = sMisspelledWord
                    aSpellingWordsRead(iSpellingWordCount, SpellingColumns.CorrectSpelling) = sCorrectSpelledWord
                    iSpellingWordCount = iSpellingWordCount + 1
                End If
            End While
            FileClose(iFile)
        End If

        iSpellingCount = iSpellingWordCount

#End Region

    End Sub

#End Region


#Region " Property 18: -  GetStopWords"

    ''' <summary>
    ''' Loads stop words from an array. Each entry is trimmed and lower-cased, and blanks are
    ''' skipped. An entry containing spaces is split into words after runs of spaces are collapsed,
    ''' so "  The  Of " gives the and of. At most MAX_STOP_WORDS entries are examined and at most
    ''' MAX_STOP_WORDS - 1 words are kept.
    ''' </summary>
    Public Sub GetStopWords(ByRef sStopWordArray() As String, Optional ByRef iStopWordCount As Integer = 0)

#Region " Definitions"

        Dim iSpaceLocation As Integer                                                                                   'Array index to check first space character
        Dim iStopWordCountMax As Integer                                                                                'Max array size of stop words array
        Dim iStopWordArrayCount As Integer                                                                              'Test value for array bounds checking of read in stopwords
        Dim sTempInputString As String                                                                                  'Working text being checked if stop word
        Dim iFirstSpace As Integer

#End Region

#Region ""

        'Init the stop word array
        Dim iStopWordCounter As Integer
        ' Every slot is cleared, including the terminator, so words from an earlier, longer load
        ' cannot survive past the end of the new list.
        For iStopWordCounter = 0 To MAX_STOP_WORDS
            aStopWordsRead(iStopWordCounter) = ""
        Next iStopWordCounter

        Dim sReadInStopWordArray() As String                                                                            'Temporary to split stop words
        iStopWordCount = 0                                                                                              'Initialize the word count
        iStopWordCountMax = MAX_STOP_WORDS                                                                              'Max array size
        iStopWordArrayCount = 0                                                                                         'Read in array index

        ' iStopWordCountMax counts entries read, blank ones included, so the loop ends after
        ' MAX_STOP_WORDS entries even if few words were kept.
        While (iStopWordArrayCount < UBound(sStopWordArray) + 1) And (iStopWordCount < MAX_STOP_WORDS) _
            And (iStopWordCountMax > 0)

            sTempInputString = LCase(Trim(sStopWordArray(iStopWordArrayCount)))
            iStopWordArrayCount = iStopWordArrayCount + 1                                                               'Get next entry in stop words array
            If Len(sTempInputString) > 0 Then
                iFirstSpace = InStr(sTempInputString, Space(1), CompareMethod.Text)                                     'Looking for a single space
                If iFirstSpace < 1 Then
                    aStopWordsRead(iStopWordCount) = sTempInputString
                    iStopWordCount = iStopWordCount + 1
                Else

                    iSpaceLocation = InStr(sTempInputString, Space(2), CompareMethod.Text)
                    ' Replace double spaces with single space
                    While iSpaceLocation > 0

                        sTempInputString = Replace(sTempInputString, Space(2), Space(1))
                        iSpaceLocation = InStr(sTempInputString, Space(2), CompareMethod.Text)

                    End While

                    sReadInStopWordArray = sTempInputString.Split(Space(1))
                    For iSpaceLocation = 0 To sReadInStopWordArray.Length - 1

                        aStopWordsRead(iStopWordCount) = sReadInStopWordArray(iSpaceLocation)
                        iStopWordCount = iStopWordCount + 1
                        If iStopWordCount >= UBound(aStopWordsRead) Then
                            ' Exit While leaves both the For loop and the enclosing While once the
                            ' list is full.
                            Exit While
                        End If

                    Next iSpaceLocation

                End If

            End If

            iStopWordCountMax = iStopWordCountMax - 1

        End While

#End Region

    End Sub

#End Region


#Region " Property 19: -  GetStopWordsFile"

    ''' <summary>
    ''' Reads up to MAX_STOP_WORDS - 1 non-blank lines and passes them to GetStopWords, which
    ''' lower-cases and splits them. When the file does not exist the count is 0 and the stop words
    ''' already loaded are kept.
    ''' </summary>
    Public Sub GetStopWordsFile(Optional ByVal strStopWordsFile As String = _
                        "", Optional ByRef iStopWordCount As Integer = 0)

#Region " Definitions"

        Dim iFileHandle As Integer
        Dim ListOfWordsArrayList As ArrayList
        Dim ListOfWordsStringArray() As String
        Dim iTempStopWordCount As Integer

#End Region

#Region ""

        Dim sTempInputString As String

        iFileHandle = FreeFile()
        ListOfWordsArrayList = New ArrayList
        ' Has one more slot than the line limit. Unused slots stay Nothing, which GetStopWords
        ' trims to blank and skips.
        ReDim ListOfWordsStringArray(MAX_STOP_WORDS)


        If Len(strStopWordsFile) < 1 Then
            strStopWordsFile = STOP_WORD_FILE
        End If

        sStopWordFile = strStopWordsFile

        If File.Exists(strStopWordsFile) Then

            FileOpen(iFileHandle, strStopWordsFile, OpenMode.Input, OpenAccess.Read, OpenShare.Shared)
            iTempStopWordCount = 0

            While (Not EOF(iFileHandle)) And (iTempStopWordCount < MAX_STOP_WORDS - 1)

                sTempInputString = Trim(LineInput(iFileHandle))
                If Len(sTempInputString) > 0 Then
                    ListOfWordsArrayList.Add(sTempInputString)
                    iTempStopWordCount = iTempStopWordCount + 1
                End If

            End While

            FileClose(iFileHandle)

            ConvertArrayList2Array(ListOfWordsArrayList, ListOfWordsStringArray)
            Call GetStopWords(ListOfWordsStringArray, iStopWordCount)

        Else : iStopWordCount = 0 : End If


#End Region

    End Sub

#End Region


#Region " Property 20: -  GetFoundStopWords"

    ''' <summary>
    ''' Returns the list object itself, which the next SQLClause call clears and refills.
    ''' </summary>
    Public ReadOnly Property GetFoundStopWords() As ArrayList

        Get
            GetFoundStopWords = aStopWordsFound
        End Get

    End Property


#End Region


#Region " Property 21: -  HowManyStopWordsFound"

    Public ReadOnly Property HasFoundStopWords() As Integer

        Get
            HasFoundStopWords = iFoundStopWords
        End Get

    End Property


#End Region


#Region " Property 22: -  HowManySpellingWordsChanged"

    Public ReadOnly Property HasChangedSpellingWords() As Integer

        Get
            HasChangedSpellingWords = iChangedSpellingWords
        End Get

    End Property


#End Region


#Region " Property 23: -  SQLCommandPrefix"

    Public WriteOnly Property SQLCommandPrefix() As String

        Set(ByVal value As String)

            ' A space is appended unless the value already ends with one, so the prefix and the
            ' clause never run together.
            If RTrim(value) = value Then : value = value & Space(1) : End If
            sCommandPrefix = value

        End Set

    End Property


#End Region


#Region " Property 24: -  SQLCommandSuffix"

    Public WriteOnly Property SQLCommandSuffix() As String

        Set(ByVal value As String)

            ' A space is prepended unless the value already starts with one.
            If LTrim(value) = value Then : value = Space(1) & value : End If
            sCommandSuffix = value

        End Set

    End Property


#End Region


#Region " Property 25: -  SQLDataPrefix"

    Public WriteOnly Property SQLDataPrefix() As String

        Set(ByVal value As String)

            ' Stored exactly as given. It replaces the LIKE opening written before every word
            ' until AddLeadingAndTrailingSpaces resets it.
            sSQLDataPrefix = value

        End Set

    End Property


#End Region


#Region " Property 26: -  SQLDataSuffix"

    Public WriteOnly Property SQLDataSuffix() As String

        Set(ByVal value As String)

            ' Trailing spaces collapse to exactly one.
            sSQLDataSuffix = RTrim(value) & Space(1)

        End Set

    End Property


#End Region


#Region " Property 27: -  MaximumAsteriskExpansion"

    Public WriteOnly Property MaximumAsteriskExpansion() As Integer

        Set(ByVal value As Integer)

            ' Anything outside 1 to MAX_ASTERISK_EXPANSION turns expansion off.
            If value > 0 And value <= MAX_ASTERISK_EXPANSION Then
                iMaxAsteriskExpansion = value
            Else
                iMaxAsteriskExpansion = 0
            End If

        End Set

    End Property

#End Region


#Region " Property 28: -  ScrubbedInputLine"

    Public ReadOnly Property ScrubbedInputLine() As String

        Get
            ScrubbedInputLine = sInputStringScrubbed
        End Get

    End Property


#End Region


#Region " Property 29: -  HasInputCharacters"

    Public ReadOnly Property HasInputCharacters() As Boolean

        Get
            HasInputCharacters = bSQLClauseHasChars
        End Get

    End Property


#End Region


#Region " Property 30: -  HasInputLineHasChanged1"

    Public ReadOnly Property HasInputLineHasChanged1() As Boolean

        Get
            ' True when scrubbing changed the text; compares the truncated input with the text
            ' after ScrubInputFinal.
            HasInputLineHasChanged1 = Not (sInputStringRaw = sInputStringScrubbed)
        End Get

    End Property


#End Region


#Region " Property 31: -  HasInputLineHasChanged2"

    Public ReadOnly Property HasInputLineHasChanged2() As Boolean

        Get
            HasInputLineHasChanged2 = bMajorInputProblem
        End Get

    End Property


#End Region


#Region " Property 32: -  HaveParensChanged"

    Public ReadOnly Property HaveParensChanged() As Boolean
        Get
            HaveParensChanged = bInputParensChanged
        End Get
    End Property

#End Region


#Region " Property 33: -  HaveDoubleQuotesChanged"

    Public ReadOnly Property HaveDoubleQuotesChanged() As Boolean
        Get
            HaveDoubleQuotesChanged = bInputQuotesChanged
        End Get
    End Property

#End Region


#End Region

#Region " PRIVATE CODE ROUTINES"

#Region " Routine 00 - Reset token array"

    ''' <summary>
    ''' Every row is reset, not just the first iMaxTokens, because CountTotalTokens scans down from
    ''' the top row.
    ''' </summary>
    Private Sub ResetArray(ByRef sArray(,) As String)

        Dim iLoop1 As Integer
        For iLoop1 = 0 To MAX_SPELLING_WORDS
            sArray(iLoop1, TokenColumns.Token) = Tokens.NULEntry
            sArray(iLoop1, TokenColumns.ActualText) = ""
        Next iLoop1

    End Sub

#End Region


#Region " Routine 0.1 - Check for all ASCII characters that are allowable as simple words"

    ''' <summary>
    ''' True when every character is a letter, digit or space. An empty string also returns true.
    ''' </summary>
    Private Function IsSimpleWord(ByVal sString As String) As Boolean

#Region " Definitions"

        Dim iLoop1 As Integer
        Dim sTestChar As String            'Single character to test

#End Region

#Region ""

        IsSimpleWord = True                                                                                             'Assume this start is all OK
        For iLoop1 = 1 To Len(sString)
            sTestChar = Mid$(sString, iLoop1, 1)
            If InStr(aFilterChars(FilterChars.CharsOnly), sTestChar) < 1 Then             'IS IT SIMPLE??
                IsSimpleWord = False
                Exit For
            End If
        Next iLoop1

#End Region

    End Function

#End Region


#Region " Routine 0.2 - Remove all lower ASCII characters from input string"

    Private Function ScrubLowerASCII(ByVal sString As String) As String

#Region " Definitions"

        Dim iASCIICounter As Integer       'Single ASCII character in for loop

#End Region

#Region ""

        ' Removes Chr(1) through Chr(6), the placeholder range used by later passes.
        For iASCIICounter = MIN_LOWER_ASCII_CHAR To MAX_LOWER_ASCII_CHAR
            sString = Replace(sString, Chr(iASCIICounter), "")
        Next iASCIICounter
        ScrubLowerASCII = sString

#End Region

    End Function

#End Region


#Region " Routine 0.3 - Remove All disallowable word characters "
    ''' <summary>
    ''' Deletes each of ( ) * - . and the double quote wherever it appears in a word, trimming after
    ''' each one, so e-mail. becomes email.
    ''' </summary>
    Private Function ScrubWord(ByVal sWord As String) As String

#Region " Definitions"

        Dim iCounter As Integer
        Dim ScrubCharacter As String

#End Region

#Region ""

        For iCounter = 1 To Len(DISALLOWED_WORD_CHARS)
            ScrubCharacter = Mid$(DISALLOWED_WORD_CHARS, iCounter, 1)
            sWord = Replace(sWord, ScrubCharacter, "")
            sWord = Trim(sWord)
        Next iCounter

        ScrubWord = sWord

#End Region

    End Function

#End Region


#Region " Routine 0.4 - Find 2 spell words in csv: misspelled word, correct spelling (left, right)"

    ''' <summary>
    ''' Accepts a line only if its first comma comes after the second character, it contains no /,
    ''' and splitting on commas gives exactly two non-empty parts. The line is lower-cased and
    ''' stripped of double quotes first, so "Teh","The" yields teh and the. Spaces around the comma
    ''' remain part of the words.
    ''' </summary>
    Private Function Get2SpellingWords(ByVal sString As String, ByRef sLeftWord As String, _
                                       ByRef sRightWord As String) As Boolean

#Region " Definitions"

        Dim iCommaLocation As Integer

#End Region

#Region ""

        Get2SpellingWords = False
        iCommaLocation = InStr(sString, ",")


        If iCommaLocation > 2 Then

            ' iCommaLocation is reused here to hold the position of the slash.
            iCommaLocation = InStr(sString, "/")
            If iCommaLocation < 1 Then
                sString = LCase(Trim(sString))
                sString = Replace(sString, DOUBLE_QUOTE, "")

                Dim aSpellingWords As String()
                aSpellingWords = Split(sString, ",")
                If aSpellingWords.Length = 2 Then

                    If Len(aSpellingWords(0)) > 0 And Len(aSpellingWords(1)) > 0 Then

                        sLeftWord = aSpellingWords(0)
                        sRightWord = aSpellingWords(1)
                        Get2SpellingWords = True

                    End If

                End If

            End If

        End If

#End Region

    End Function

#End Region


#Region " Routine 0.5 - Implement a case insensitive spell checking method"

    ''' <summary>
    ''' Compares the lower-cased word with each loaded misspelled entry, in load order. The first
    ''' match replaces the word with its stored lower-case correction and counts one change. The
    ''' scan stops at the first empty entry.
    ''' </summary>
    Private Function SpellCheck1Word(ByVal sWord As String) As String

#Region " Definitions"

        Dim iSpellingWordCount As Integer                                                                               'Current spell word being checked

#End Region

#Region ""

        For iSpellingWordCount = 0 To MAX_SPELLING_WORDS - 1
            If Len(aSpellingWordsRead(iSpellingWordCount, SpellingColumns.Misspelled)) > 0 Then
                If LCase(sWord) = aSpellingWordsRead _
                    (iSpellingWordCount, SpellingColumns.Misspelled) Then
                    sWord = aSpellingWordsRead(iSpellingWordCount, SpellingColumns.CorrectSpelling)
                    iChangedSpellingWords = iChangedSpellingWords + 1
                    Exit For
                End If
            Else : Exit For : End If
        Next iSpellingWordCount

        SpellCheck1Word = sWord

#End Region

    End Function

#End Region


#Region " Routine 1 - Replace single quotes by double single quotes, for one single quote"

    ''' <summary>
    ''' Doubles every apostrophe, so O'Brien becomes O''Brien and the word stays inside a single
    ''' string literal in LIKE '%...%'. Apostrophes never take the simple-word path, because
    ''' CharsOnly does not contain them.
    ''' </summary>
    Private Function ConvertSingleQuotes(ByVal sString As String) As String

#Region " Definitions"

        Dim sTwoSingleQuotes As String
        Dim iSingleQuotes As Integer

        sTwoSingleQuotes = "''"

#End Region

#Region ""

        iSingleQuotes = InStr(sString, SINGLE_QUOTE)

        If iSingleQuotes > 0 Then
            sString = Replace(sString, SINGLE_QUOTE, sTwoSingleQuotes)
        End If

        ConvertSingleQuotes = sString

#End Region

    End Function

#End Region


#Region " Routine 2 - Replace double quotes by escaped double quotes"

    ''' <summary>
    ''' When the text is nothing but quotes and the brand supports backslash escapes, each quote
    ''' becomes a backslash plus the Chr(1) placeholder. Otherwise doubled quotes collapse to single
    ''' ones. An even count keeps phrases by padding each quote with spaces, so say "hi there" gives
    ''' say, a spaced quote, hi there, and another spaced quote. An odd count turns every quote into
    ''' a space and drops all phrase grouping.
    ''' </summary>
    Private Function ConvertDoubleQuotes(ByVal sString As String, Optional ByVal iDBType As Integer = DatabaseTypes.Unknown) As String


#Region " Definitions"

        Dim sDoubleQuotes As String
        Dim iCount As Integer           'local count of dbl quotes
        Dim iCountDoubleQuotesStart As Integer

        sDoubleQuotes = DOUBLE_QUOTE & DOUBLE_QUOTE

#End Region

#Region ""

        'Replaces double quotes by escaped double quotes

        iCount = strCount(sString, DOUBLE_QUOTE)

        iCountDoubleQuotesStart = iCount

        If iCount > 0 Then

            If IsAllMatch(sString, DOUBLE_QUOTE) = True And IsEscapeCharSupported(iDBType) = True Then
                sString = Replace(sString, DOUBLE_QUOTE, "\" & Chr(TEMP_DOUBLE_QUOTE))
            Else

                ' The first pass runs whenever any quote exists, and later passes repeat while ""
                ' pairs remain. For example, four quotes shrink to two, then to one.
                While iCount > 0

                    sString = Replace(sString, sDoubleQuotes, DOUBLE_QUOTE)
                    iCount = strCount(sString, sDoubleQuotes)

                End While

                If IsCountEven(sString, DOUBLE_QUOTE) = True Then
                    sString = Replace(sString, DOUBLE_QUOTE, Space(1) & DOUBLE_QUOTE & Space(1))
                Else
                    sString = Replace(sString, DOUBLE_QUOTE, Space(1))
                End If

            End If

        End If

        ' Any change in the number of quotes sets the flag behind HaveDoubleQuotesChanged.
        If iCountDoubleQuotesStart <> strCount(sString, DOUBLE_QUOTE) Then bInputQuotesChanged = True


        ConvertDoubleQuotes = sString

#End Region

    End Function

#End Region


#Region " Routine 2.1 - Count occurrences of a character/string"

    ''' <summary>
    ''' Counts overlapping occurrences, so aaa contains aa twice. No match, or an empty string to
    ''' search, gives 0.
    ''' </summary>
    Private Function strCount(ByVal sString As String, ByVal sChar As String) As Integer

#Region " Definitions"

        Dim sCharTemp As String                 'Single char being tested
        Dim iLoop As Integer                    'DoLoop counter
        Dim iCount As Integer                   'Number of occurences

#End Region

#Region ""

        iCount = 0
        If InStr(sString, sChar) > 0 Then
            For iLoop = 1 To Len(sString)
                sCharTemp = Mid$(sString, iLoop, Len(sChar))
                If sCharTemp = sChar Then
                    iCount = iCount + 1
                End If
            Next iLoop
        End If

        strCount = iCount

#End Region

    End Function

#End Region


#Region " Routine 2.2: -  IsEscapeCharSupported"
    ''' <summary>
    ''' Only MicrosoftSQLServer returns true. Every other brand, Oracle included, leaves the
    ''' function false.
    ''' </summary>
    Private Function IsEscapeCharSupported(ByVal iDBType As Integer) As Boolean

        IsEscapeCharSupported = False
        Select Case iDBType
            Case DatabaseTypes.Unknown
            Case DatabaseTypes.IndexingServices
            Case DatabaseTypes.MicrosoftSQLServer
                IsEscapeCharSupported = True
            Case DatabaseTypes.MySQL
            Case DatabaseTypes.SQLite
        End Select

    End Function

#End Region


#Region " Routine 3 - Separate ""( )"" from text but not inside ""(...)"""


    ''' <summary>
    ''' Without double quotes, every parenthesis is padded with spaces. Text made only of
    ''' parentheses is left alone, and a single word ending in ( is wrapped whole in quotes, so abc(
    ''' becomes "abc(". With quotes present, the text is walked character by character and only
    ''' parentheses outside quoted phrases are padded.
    ''' </summary>
    Private Function SpaceOutParens(ByVal sString As String) As String

#Region " Definitions"

        Dim sFirstChar As String
        Dim iStringLoop As Integer
        Dim sSingleChar As String
        Dim sNextChar As String
        Dim bInDoubleQuotes As Boolean
        Dim sParens As String

        sParens = "()"
        bInDoubleQuotes = False

#End Region

#Region ""

        iStringLoop = InStr(sString, DOUBLE_QUOTE)                                                                      'Use this to see if quotes...
        If iStringLoop < 1 Then

            If IsAllMatch(sString, sParens) = False Then
                If Right$(sString, 1) = LEFT_PAREN And InStr(Trim(sString), Space(1)) < 1 Then
                    sString = DOUBLE_QUOTE & sString & DOUBLE_QUOTE
                Else
                    sString = Replace(sString, LEFT_PAREN, Space(1) & LEFT_PAREN & Space(1))
                    sString = Replace(sString, RIGHT_PAREN, Space(1) & RIGHT_PAREN & Space(1))
                End If
            End If

        Else

            ' The For limit is fixed when the loop starts, and each padded parenthesis shifts the
            ' rest of the text right by two. The trailing padding of twice the length keeps the
            ' shifted original text inside that limit, and the leading space gives the first
            ' character a left neighbour.
            sString = Space(1) & sString & Space(Len(sString) * 2)

            For iStringLoop = 2 To Len(sString) - 1

                sSingleChar = Mid$(sString, iStringLoop, 1)
                If sSingleChar = DOUBLE_QUOTE Then
                    bInDoubleQuotes = Not (bInDoubleQuotes)
                End If

                If bInDoubleQuotes = False Then

                    sFirstChar = Mid$(sString, iStringLoop - 1, 1)
                    sNextChar = Mid$(sString, iStringLoop + 1, 1)

                    ' After an insert, the parenthesis sits one position further on with spaces on
                    ' both sides, so the next step sees it again and leaves it alone.
                    If (sSingleChar = LEFT_PAREN Or sSingleChar = RIGHT_PAREN) _
                        And (sFirstChar <> (Space(1)) Or sNextChar <> (Space(1))) Then

                        sString = Left$(sString, iStringLoop - 1) & Space(1) & sSingleChar _
                            & Space(1) & Mid$(sString, iStringLoop + 1)

                    End If

                End If

            Next iStringLoop

            sString = Trim(sString)

        End If

        SpaceOutParens = sString

#End Region

    End Function

#End Region


#Region " Routine 3.1 - IsCountEven"

    Private Function IsCountEven(ByVal sString As String, ByVal aChar As String) As Boolean

#Region ""

        IsCountEven = True
        If strCount(sString, aChar) Mod 2 = 1 Then
            IsCountEven = False
        End If

#End Region

    End Function

#End Region


#Region " Routine 3.2 - Parse out field names for database query"

    ''' <summary>
    ''' Splits the comma list, drops blank names and joins the rest with the brand's concatenation
    ''' operator. With padding, Title, Body under + concatenation gives ' '+Title+' '+Body+' ';
    ''' without padding it gives Title+Body. An empty list returns an empty string. iIndex is still
    ''' 0 on first use, so the first name comes from index 0.
    ''' </summary>
    Private Function ParseFieldNames(ByVal sFieldList As String, ByVal bAddSpaces As Boolean) As String

#Region ""

        Dim sString1 As String                                                                                          'Single Word from field list
        Dim iIndex As Integer                                                                                           'Loop Index
        Dim aWords As String()
        Dim aFieldNames As ArrayList
        Dim sReturn As String = ""

        aWords = sFieldList.Split(vbComma)
        aFieldNames = New ArrayList
        For Each sString1 In aWords

            sReturn = Trim(sString1)
            If sReturn.Length > 0 Then
                aFieldNames.Add(sReturn)
            End If

        Next

        If aFieldNames.Count > 0 Then
            If bAddSpaces = True Then
                sReturn = sFieldNamePrefix & aFieldNames(iIndex).ToString
                For iIndex = 1 To aFieldNames.Count - 1 Step 1
                    sReturn = sReturn & sFieldNameSuffix & Mid$(sFieldNamePrefix, 4) & aFieldNames(iIndex).ToString  'Brand's concatenation
                Next iIndex
                sReturn = sReturn & sFieldNameSuffix
            Else
                sReturn = aFieldNames(iIndex).ToString
                For iIndex = 1 To aFieldNames.Count - 1 Step 1
                    sReturn = sReturn & Mid$(sFieldNamePrefix, 4) & aFieldNames(iIndex).ToString
                Next iIndex
            End If
        End If

        ParseFieldNames = sReturn
#End Region

    End Function

#End Region


#Region " Routine 4 - Convert csv number range to OR'd phrase index"

    ''' <summary>
    ''' Rewrites up to MAX_NUMBER_RANGES_IN_QUERY ranges a..b as a parenthesised list joined by |,
    ''' which ConvertORs later turns into ORs. For x 1..5, the dots sit at position 4, the digits 1
    ''' and 5 are read, and the text becomes x ( 1|2|3|4|5 ). A hyphen before a range makes it NOT (
    ''' ... ), and b..a is swapped into ascending order.
    ''' </summary>
    Private Function ExpandNumberRanges(ByVal sString As String) As String

#Region " Definitions"

        Dim sPreviousChar As String
        Dim iIncrement As Double
        Dim iCounter As Double
        Dim iValueCounter As Integer
        Dim iLoop As Integer
        Dim iRangeLoop As Integer
        Dim lNumber As Long
        Dim lFixedPartOfNumber As Long
        Dim lVariablePartOfNumber As Long
        Dim iStringIndex As Integer
        Dim sNewInput As String
        Dim sPrefix As String
        Dim sSuffix As String

        ' One-based: slot n holds the position of the first dot of range n. Positions are shifted
        ' as earlier ranges lengthen the text.
        Dim iInputRangeIndex(MAX_NUMBER_RANGES_IN_QUERY) As Integer                                                     'Counting # of ranges typed by user
        Dim iNumberOfNumberRanges As Integer
        Dim bReversed As Boolean

#End Region

#Region ""

        iNumberOfNumberRanges = CountNumberRanges(sString, iInputRangeIndex)

        For iValueCounter = 1 To iNumberOfNumberRanges

            sPrefix = ""
            sSuffix = ""
            sNewInput = LEFT_PAREN & Space(1)

            If IsPrefixNumber(sString, iInputRangeIndex(iValueCounter), _
                lFixedPartOfNumber, sPrefix) = True Then

                If IsSuffixNumber(sString, iInputRangeIndex(iValueCounter), _
                    lVariablePartOfNumber, sSuffix) = True Then

                    'We found a number range
                    bReversed = ReverseNumberRanges(lFixedPartOfNumber, _
                                                    lVariablePartOfNumber, sPrefix, sSuffix)

                    If bReversed = False Then
                        ' Position of the character just before the left number, checked for a
                        ' minus sign. After a swap, sPrefix holds the right number's text and
                        ' sSuffix the left one's, so the second formula subtracts the suffix
                        ' length.
                        iStringIndex = iInputRangeIndex(iValueCounter) - Len(sPrefix) - 1
                    Else
                        iStringIndex = iInputRangeIndex(iValueCounter) - Len(sPrefix) - (1 + Len(sSuffix) _
                                       - Len(sPrefix))
                    End If

                    If iStringIndex > 0 Then

                        sPreviousChar = Mid$(sString, iStringIndex, 1)
                        If sPreviousChar = HYPHEN Then

                            ' The hyphen is added to whichever string holds the left number's
                            ' text, so the splice below removes it too.
                            sNewInput = "NOT ("

                            If bReversed = False Then
                                sPrefix = HYPHEN & sPrefix
                            Else
                                sSuffix = HYPHEN & sSuffix
                            End If

                        End If

                    End If

                    ' Spans under 341 are listed in full. Wider spans list 343 values: 114 in a
                    ' row from the start, 114 spread evenly, then the last 115 in a row up to the
                    ' end. For 1..1000 that gives 1 to 114, then values from 115 rising by about
                    ' 6.76, then 886 to 1000.
                    If lVariablePartOfNumber - lFixedPartOfNumber < 341 Then

                        For lNumber = lFixedPartOfNumber To lVariablePartOfNumber
                            If lNumber < lVariablePartOfNumber Then
                                sNewInput = sNewInput & CStr(lNumber) & OR_BAR
                            Else
                                sNewInput = sNewInput & CStr(lNumber) & Space(1) & RIGHT_PAREN
                            End If
                        Next lNumber

                    Else
                        iIncrement = (lVariablePartOfNumber - lFixedPartOfNumber - 114 * 2) / 114
                        iCounter = lFixedPartOfNumber
                        For iLoop = 1 To 114
                            sNewInput = sNewInput & CStr(CLng(iCounter)) & OR_BAR
                            iCounter = iCounter + 1
                        Next iLoop

                        For iLoop = 1 To 114
                            sNewInput = sNewInput & CStr(CLng(iCounter)) & OR_BAR
                            iCounter = iCounter + iIncrement
                        Next iLoop

                        For iLoop = 1 To 115
                            If iLoop < 115 Then
                                sNewInput = sNewInput & CStr(CLng(iCounter)) & OR_BAR
                            Else
                                sNewInput = sNewInput & CStr(CLng(iCounter)) & Space(1) & RIGHT_PAREN
                            End If
                            iCounter = iCounter + 1
                        Next iLoop

                    End If

                    ' iStringIndex now holds the old length, so later range positions can be
                    ' shifted by how much this splice lengthened the text.
                    iStringIndex = Len(sString)                                                                         'Need to find differential length
                    If bReversed = False Then
                        ' Removes the left number, both dots and the right number: Left$ keeps the
                        ' text before the left number and Mid$ resumes after the right one.
                        sString = Left$(sString, iInputRangeIndex(iValueCounter) - Len(sPrefix) - _
                            1) & sNewInput & Mid$(sString, iInputRangeIndex(iValueCounter) + Len(sSuffix) + 2)
                    Else
                        sString = Left$(sString, iInputRangeIndex(iValueCounter) - Len(sSuffix) - _
                            1) & sNewInput & Mid$(sString, iInputRangeIndex(iValueCounter) + Len(sPrefix) + 2)
                    End If

                    For iRangeLoop = iValueCounter + 1 To iNumberOfNumberRanges
                        iInputRangeIndex(iRangeLoop) = iInputRangeIndex(iRangeLoop) + (Len(sString) - _
                            iStringIndex)
                    Next iRangeLoop


                End If

            End If

        Next iValueCounter

        ExpandNumberRanges = sString

#End Region

    End Function

#End Region


#Region " Routine 4.1 - See if digits are attached to the left and create number range prefix"

    ''' <summary>
    ''' Walks left from the character before the dots, prepending digits to strBegin, so strBegin
    ''' must start empty. A hyphen ends the walk and is stepped over. Succeeds only if a space
    ''' precedes the digits or hyphen and there are at most 18 digits. The returned number is never
    ''' negative; the caller handles the hyphen.
    ''' </summary>
    Private Function IsPrefixNumber(ByVal sString As String, ByVal iBegin As Integer, _
        ByRef lNumber As Long, ByRef strBegin As String) As Boolean

#Region " Definitions"

        Dim sNumberRangeBeginChar As String

#End Region

#Region ""

        'Init. key variables for here
        sNumberRangeBeginChar = ""
        IsPrefixNumber = False
        'Check for only digits and a minus in a range
        'e.g. "-1234..5678"

        sString = Space(1) & sString

        For iBegin = iBegin To 1 Step -1
            sNumberRangeBeginChar = Mid$(sString, iBegin, 1)
            If (sNumberRangeBeginChar >= "0") And (sNumberRangeBeginChar <= "9") Then
                strBegin = sNumberRangeBeginChar & strBegin
            ElseIf sNumberRangeBeginChar = HYPHEN Then
                iBegin = iBegin - 1
                sNumberRangeBeginChar = Mid$(sString, iBegin, 1)
                Exit For
            Else
                Exit For
            End If
        Next iBegin

        If sNumberRangeBeginChar = Space(1) And Len(strBegin) <= MAX_VALUE_LENGTH_NUMBER_RANGES Then
            lNumber = CLng(Val(strBegin))
            IsPrefixNumber = True
        End If

#End Region

    End Function

#End Region


#Region " Routine 4.2 - See if more numbers are attached to the right and create number range suffix"

    ''' <summary>
    ''' Reads digits starting two characters after iBegin, just past the second dot, and succeeds
    ''' only if a space follows them and there are at most 18. The space appended below lets a range
    ''' at the very end pass. strEnd must start empty.
    ''' </summary>
    Private Function IsSuffixNumber(ByVal sString As String, ByVal iBegin As Integer, _
        ByRef lNumber As Long, ByRef strEnd As String) As Boolean

#Region " Definitions"

        Dim iEnd As Integer
        Dim sNumberRangeBeginChar As String

#End Region

#Region ""

        'Init. key variables for here
        sNumberRangeBeginChar = ""
        IsSuffixNumber = False
        'Check for only digits and a minus in a range
        'e.g. "-1234..5678"


        sString = sString & Space(1)

        For iEnd = iBegin + 2 To Len(sString)
            sNumberRangeBeginChar = Mid$(sString, iEnd, 1)
            If (sNumberRangeBeginChar >= "0") And (sNumberRangeBeginChar <= "9") Then
                strEnd = strEnd & sNumberRangeBeginChar
            Else
                Exit For
            End If
        Next iEnd

        If sNumberRangeBeginChar = Space(1) And Len(strEnd) <= MAX_VALUE_LENGTH_NUMBER_RANGES Then
            lNumber = CLng(Val(strEnd))
            IsSuffixNumber = True
        End If

#End Region

    End Function

#End Region


#Region " Routine 4.3 - Reverse front and back of number ranges; swap lFirst,lLast & swap strFirst,strLast"

    ''' <summary>
    ''' Swaps both numbers and their texts when a range is written high to low. Returns true when it
    ''' swapped, and the caller then adjusts its position arithmetic.
    ''' </summary>
    Private Function ReverseNumberRanges(ByRef lngBegin As Long, ByRef lngEnd As Long, _
                                         ByRef strBegin As String, ByRef strEnd As String) As Boolean

#Region " Definitions"

        Dim lTemp As Long

#End Region

#Region ""

        lTemp = lngEnd
        Dim sTempString As String
        sTempString = strEnd
        ReverseNumberRanges = False

        If lngBegin > lngEnd Then
            lngEnd = lngBegin
            strEnd = strBegin
            lngBegin = lTemp
            strBegin = sTempString
            ReverseNumberRanges = True
        End If


#End Region

    End Function

#End Region


#Region " Routine 4.4 - Count number of ranges"

    ''' <summary>
    ''' Records the position of each .. that has a digit directly on both sides and lies outside
    ''' double quotes, stopping at MAX_NUMBER_RANGES_IN_QUERY. The text is padded with one space at
    ''' each end, and iLoop - 1 converts back to the first dot's position in the unpadded text.
    ''' </summary>
    Private Function CountNumberRanges(ByVal sString As String, ByRef iStart() As Integer) As Integer

#Region " Definitions"

        Dim iLoop As Integer
        Dim iCountRange As Integer
        Dim bEscaped As Boolean
        Dim iDDotPosition As Integer

#End Region

#Region ""
        iCountRange = 0
        bEscaped = False
        iDDotPosition = InStr(sString, DECIMAL_POINT & DECIMAL_POINT)

        If iDDotPosition > 0 Then

            sString = Space(1) & sString & Space(1)

            For iLoop = 1 To Len(sString)

                If Mid$(sString, iLoop, 1) = DOUBLE_QUOTE Then
                    bEscaped = Not (bEscaped)
                End If

                If bEscaped = False AndAlso (Mid$(sString, iLoop, 1) = DECIMAL_POINT And Mid$(sString, iLoop + 1, 1) = DECIMAL_POINT) _
                    AndAlso (IsNumeric(Mid$(sString, iLoop - 1, 1)) And IsNumeric(Mid$(sString, iLoop + 2, 1))) Then

                    iCountRange = iCountRange + 1
                    iStart(iCountRange) = iLoop - 1
                    If iCountRange = MAX_NUMBER_RANGES_IN_QUERY Then
                        Exit For
                    End If

                End If

            Next iLoop

        End If

        CountNumberRanges = iCountRange

#End Region

    End Function

#End Region


#Region " Routine 5 - Convert asterisks for goodies"

    ''' <summary>
    ''' Replaces word* or *word with an OR group of underscore variants; underscore is the
    ''' single-character wildcard of SQL LIKE. With expansion 2, cat* becomes (cat OR cat_ OR cat__)
    ''' and *cat becomes (cat OR _cat OR __cat). A leading hyphen turns the group into NOT ( ... ).
    ''' Nothing happens while iMaxAsteriskExpansion is 0.
    ''' </summary>
    Private Function ConvertAsterisks(ByVal sString As String) As String

#Region " Definitions"

        Dim sBeforeString As String
        Dim sNewString As String
        Dim iCounter As Integer
        Dim iLoop As Integer
        Dim iOriginalLen As Integer
        Dim iTotalAsterisks As Integer
        ' Rows are one-based. Column Index holds the asterisk's position, and BeginOrEnd says
        ' which side of the word the asterisk is on.
        Dim iAsterisks(MAX_NUMBER_ASTERISK_WORDS, 1) As Integer                                                         'Counting # asterix words?
        Dim sRootWord As String
        Dim sAsterisk As String

#End Region

#Region ""

        If iMaxAsteriskExpansion > 0 Then

            iTotalAsterisks = CountAsterisks(sString, iAsterisks)

            For iCounter = 1 To iTotalAsterisks
                sBeforeString = ""
                sRootWord = GetRootWord(sString, iAsterisks(iCounter, AsteriskColumns.Index), _
                    iAsterisks(iCounter, AsteriskColumns.BeginOrEnd))

                ' An empty root means the word held characters other than letters and digits, and
                ' that wildcard is left as typed.
                If Len(sRootWord) > 0 Then

                    If Left$(sRootWord, 1) <> HYPHEN Then
                        sNewString = LEFT_PAREN
                    Else
                        sNewString = "NOT ("
                        sRootWord = Mid$(sRootWord, 2)
                        sBeforeString = HYPHEN
                    End If

                    If iAsterisks(iCounter, AsteriskColumns.BeginOrEnd) = ASTERISK_BEGIN_WORD Then

                        For iLoop = 0 To iMaxAsteriskExpansion                                                          'Expand Underscores

                            If iLoop < iMaxAsteriskExpansion Then
                                sNewString = sNewString & StrDup(iLoop, UNDER_SCORE) & sRootWord & Space(1) & "OR" & Space(1)
                            Else
                                sNewString = sNewString & StrDup(iLoop, UNDER_SCORE) & sRootWord & RIGHT_PAREN
                            End If

                        Next iLoop

                        sAsterisk = ASTERISK & sRootWord

                    Else

                        For iLoop = 0 To iMaxAsteriskExpansion                                                          'Expand Underscores

                            If iLoop < iMaxAsteriskExpansion Then
                                sNewString = sNewString & sRootWord & StrDup(iLoop, UNDER_SCORE) & Space(1) & "OR" & Space(1)
                            Else
                                sNewString = sNewString & sRootWord & StrDup(iLoop, UNDER_SCORE) & RIGHT_PAREN & Space(1)

                            End If

                        Next iLoop

                        sAsterisk = sBeforeString & sRootWord & ASTERISK

                    End If

                    ' For *word, the text from the asterisk through the root is replaced. For
                    ' word*, the text from the root's start, any hyphen included, through the
                    ' asterisk is replaced. Later positions are then shifted by the change in
                    ' length.
                    iOriginalLen = Len(sString)                                                                         'Length difference
                    If iAsterisks(iCounter, AsteriskColumns.BeginOrEnd) = ASTERISK_BEGIN_WORD Then
                        sString = Left$(sString, iAsterisks(iCounter, AsteriskColumns.Index) - 1) & _
                                   sNewString & Mid$(sString, iAsterisks(iCounter, AsteriskColumns.Index) + Len(sAsterisk))

                    Else

                        sString = Left$(sString, iAsterisks(iCounter, AsteriskColumns.Index) - Len(sAsterisk)) & _
                                    sNewString & Mid$(sString, iAsterisks(iCounter, AsteriskColumns.Index) + 1)

                    End If

                    For iLoop = iCounter + 1 To iTotalAsterisks                                                         'Readjust the other highlight locations
                        iAsterisks(iLoop, AsteriskColumns.Index) = iAsterisks(iLoop, AsteriskColumns.Index) _
                            + (Len(sString) - iOriginalLen)
                    Next iLoop

                End If

            Next iCounter

        End If

        ConvertAsterisks = sString

#End Region

    End Function

#End Region


#Region " Routine 5.1 - Count how many asterisks are there (...may not be any)"

    ''' <summary>
    ''' Finds asterisks at a word edge outside quotes. A space, then *, then a CharsOnly character
    ''' marks *word; a CharsOnly character, then *, then a space marks word*. Two spaces of padding
    ''' keep the look-around in range, and both formulas convert back to the asterisk's position in
    ''' the unpadded text. cat*dog is not counted.
    ''' </summary>
    Private Function CountAsterisks(ByVal sString As String, ByRef iStart(,) As Integer) As Integer

#Region " Definitions"

        Dim iAsteriskCount As Integer
        Dim bEscaped As Boolean
        Dim iAsteriskLocation As Integer
        Dim iIndex As Integer

#End Region
#Region ""

        iAsteriskCount = 0
        bEscaped = False
        iAsteriskLocation = InStr(sString, ASTERISK)


        If iAsteriskLocation > 0 Then

            sString = Space(2) & sString & Space(2)

            For iIndex = 1 To Len(sString)                                                                              'Goes char by char

                If Mid$(sString, iIndex, 1) = DOUBLE_QUOTE Then
                    bEscaped = Not (bEscaped)
                End If

                If bEscaped = False Then

                    If (Mid$(sString, iIndex, 1) = Space(1)) And (Mid$(sString, iIndex + 1, 1) = ASTERISK) Then

                        If IsCharacter(Mid$(sString, iIndex + 2, 1)) = True Then

                            iAsteriskCount = iAsteriskCount + 1
                            iStart(iAsteriskCount, AsteriskColumns.Index) = iIndex - 2 + 1
                            iStart(iAsteriskCount, AsteriskColumns.BeginOrEnd) = ASTERISK_BEGIN_WORD

                            If iAsteriskCount = MAX_NUMBER_ASTERISK_WORDS Then Exit For

                        Else
                            Mid$(sString, iIndex + 2, 1) = Space(1)
                        End If

                    End If

                    If (Mid$(sString, iIndex, 1) = ASTERISK) And (Mid$(sString, iIndex + 1, 1) = Space(1)) Then
                        If IsCharacter(Mid$(sString, iIndex - 1, 1)) = True Then

                            iAsteriskCount = iAsteriskCount + 1
                            iStart(iAsteriskCount, AsteriskColumns.Index) = iIndex - 2
                            iStart(iAsteriskCount, AsteriskColumns.BeginOrEnd) = ASTERISK_END_WORD

                            If iAsteriskCount = MAX_NUMBER_ASTERISK_WORDS Then Exit For

                        Else
                            Mid$(sString, iIndex + 2, 1) = Space(1)
                        End If

                    End If

                End If

            Next iIndex

        End If

        CountAsterisks = iAsteriskCount

#End Region

    End Function

#End Region


#Region " Routine 5.2 - Find the root word corresponding to asterisk word"

    ''' <summary>
    ''' Returns the word attached to the asterisk. In big cat*, with the asterisk at 8, the code
    ''' walks back from the t to the space and returns cat. Returns an empty string if the word
    ''' contains anything other than letters and digits, apart from a leading hyphen.
    ''' </summary>
    Private Function GetRootWord(ByVal sString As String, ByVal iOffset As Integer, ByVal _
        iBegOrEnd As Integer) As String

#Region " Definitions"

        Dim iWordEnd As Integer
        Dim iWordBeg As Integer
        Dim sCharacter As String

#End Region

#Region ""

        GetRootWord = ""
        sString = Space(1) & sString & Space(1)
        If iBegOrEnd = ASTERISK_BEGIN_WORD Then

            iWordBeg = iOffset + 1 + 1
            iWordEnd = InStr(iOffset + 1, sString, Space(1))

            GetRootWord = Mid$(sString, iWordBeg, iWordEnd - iWordBeg)
        Else

            iWordEnd = iOffset - 1
            iWordBeg = iWordEnd + 1

            sCharacter = ""
            While sCharacter <> Space(1) And iWordBeg > 1
                iWordBeg = iWordBeg - 1
                sCharacter = Mid$(sString, iWordBeg, 1)

            End While

            GetRootWord = Mid$(sString, iWordBeg, iWordEnd - iWordBeg + 2)

        End If

        GetRootWord = Trim(GetRootWord)

        For iWordBeg = 1 To Len(GetRootWord)
            sCharacter = Mid$(GetRootWord, iWordBeg, 1)
            If Not (IsCharacter(sCharacter)) And Not (IsNumeric(sCharacter)) _
                And Not (iWordBeg = 1 And sCharacter = HYPHEN) Then                                                     'Leading hyphen is a NOT
                GetRootWord = ""
                Exit Function
            End If

        Next iWordBeg

#End Region

    End Function

#End Region


#Region " Routine 5.3 - See if character is original filter1 alphabetic character or additional allowable char"

    Private Function IsCharacter(ByVal aChar As String, Optional ByVal sAdditionalChars As String _
        = "") As Boolean

#Region " Definitions"

        Dim iLocation As Integer

#End Region

#Region ""


        ' Only the first character is tested. An empty argument counts as a match, because InStr
        ' returns 1 for an empty search string.
        aChar = Left$(aChar, 1)
        iLocation = InStr(aFilterChars(FilterChars.CharsOnly) & sAdditionalChars, aChar)
        If iLocation = 0 Then IsCharacter = False Else IsCharacter = True

#End Region

    End Function

#End Region


#Region " Routine 5.4 - Tells whether entire string is composed of a given set of characters"

    ''' <summary>
    ''' Replaces every character of sChars with the Chr(2) placeholder and checks that nothing else
    ''' is left. (() against () is true, and an empty string is also true.
    ''' </summary>
    Private Function IsAllMatch(ByVal sString As String, ByVal sChars As String) As Boolean

#Region " Definitions"

        Dim iCharLoop As Integer
        Dim sChar As String

#End Region

#Region ""

        IsAllMatch = False
        For iCharLoop = 1 To Len(sChars)
            sChar = Mid$(sChars, iCharLoop, 1)
            sString = Replace(sString, sChar, Chr(TEMP_ASCII_CHAR))
        Next iCharLoop

        If sString = StrDup(Len(sString), Chr(TEMP_ASCII_CHAR)) Then
            IsAllMatch = True
        End If

#End Region

    End Function

#End Region


#Region " Routine 6 - Convert the not to non-space sign"

    ''' <summary>
    ''' Outside quotes, a hyphen becomes NOT when it follows a space and precedes a letter, digit or
    ''' space, or when it precedes a space and an opening parenthesis. So cat -dog gives cat NOT
    ''' dog, while e-mail is unchanged. The padding of one space before and two after lets the
    ''' look-around work at both ends, and the loop covers exactly the original characters.
    ''' </summary>
    Private Function ConvertNOTs(ByVal sString As String) As String

#Region " Definitions"

        Dim iLoop As Integer
        Dim sSingleChar As String
        Dim sPreviousChar As String
        Dim sFollowingChar As String
        Dim sFollowingChar2 As String
        Dim bEscaped As Boolean
        Dim sNotString As String
        Dim iHyphenPos As Integer

        sNotString = ""
        bEscaped = False
        iHyphenPos = InStr(sString, HYPHEN)

#End Region

#Region ""

        If iHyphenPos > 0 Then

            sString = Space(1) & sString & Space(2)
            For iLoop = 2 To Len(sString) - 2
                sSingleChar = Mid$(sString, iLoop, 1)
                sPreviousChar = Mid$(sString, iLoop - 1, 1)
                sFollowingChar = Mid$(sString, iLoop + 1, 1)
                sFollowingChar2 = Mid$(sString, iLoop + 2, 1)


                If sSingleChar = DOUBLE_QUOTE Then
                    bEscaped = Not (bEscaped)
                End If

                If (sSingleChar <> HYPHEN) Then
                   sNotString = sNotString & sSingleChar
                ElseIf bEscaped = False Then
                   If (sPreviousChar = Space(1) And IsCharacter(sFollowingChar)) Or (sFollowingChar = Space(1) _
                      And sFollowingChar2 = LEFT_PAREN) Then
                      sNotString = sNotString & "NOT "
                   Else : sNotString = sNotString & sSingleChar : End If
                Else : sNotString = sNotString & sSingleChar : End If

            Next iLoop

        Else : sNotString = sString : End If

        ConvertNOTs = Trim(sNotString)

#End Region

    End Function

#End Region


#Region " Routine 7 - Convert the OR Signs to OR's"

    ''' <summary>
    ''' Outside quotes, each | becomes  OR , so a|b gives a OR b. Inside a quoted phrase the bar is
    ''' kept.
    ''' </summary>
    Private Function ConvertORs(ByVal sString As String) As String

#Region " Definitions"

        Dim iStringLoop As Integer
        Dim sSingleChar As String
        Dim sReplaceORString As String
        Dim bEscaped As Boolean

        sReplaceORString = ""
        bEscaped = False

#End Region

#Region ""

        For iStringLoop = 1 To Len(sString)
           sSingleChar = Mid$(sString, iStringLoop, 1)
           If sSingleChar = DOUBLE_QUOTE Then
             bEscaped = Not (bEscaped)
           End If

           If sSingleChar <> OR_BAR Then
             sReplaceORString = sReplaceORString & sSingleChar
           ElseIf bEscaped = False Then
             sReplaceORString = sReplaceORString & " OR "
           Else : sReplaceORString = sReplaceORString & sSingleChar : End If

        Next iStringLoop

        ConvertORs = Trim(sReplaceORString)

#End Region

    End Function

#End Region


#Region " Routine 8 - Remove + sign & space after if in quotes"

    ''' <summary>
    ''' Outside quotes, a + at the start of the text or after a space is dropped, so +cat dog +fish
    ''' becomes cat dog fish. Other plus signs stay, so c++ is unchanged.
    ''' </summary>
    Private Function ConvertPlusSigns(ByVal sString As String) As String

#Region " Definitions"

        Dim iStringLoop As Integer
        Dim sSingleChar As String
        Dim sPreviousChar As String
        Dim sFixPlusSignsString As String
        Dim bEscaped As Boolean

        sFixPlusSignsString = ""
        bEscaped = False

#End Region
#Region ""

        sString = Space(1) & sString
        For iStringLoop = 2 To Len(sString)
            sSingleChar = Mid$(sString, iStringLoop, 1)                                                                 'FIRST POSITION WILL JUST BE A SPACE
            sPreviousChar = Mid$(sString, iStringLoop - 1, 1)
            If sSingleChar = DOUBLE_QUOTE Then
                bEscaped = Not (bEscaped)
            End If

            If sSingleChar = PLUS_SIGN And sPreviousChar = Space(1) Then
                If bEscaped = True Then
                    sFixPlusSignsString = sFixPlusSignsString & sSingleChar
                End If
            Else
                sFixPlusSignsString = sFixPlusSignsString & sSingleChar
            End If
        Next iStringLoop

        ConvertPlusSigns = Trim(sFixPlusSignsString)

#End Region

    End Function

#End Region


#Region " Routine 9 - Convert leading or trailing ""AND"" ""OR"" ""NOT"" to lowercase"

    ''' <summary>
    ''' Lower-cases an upper-case AND, OR or NOT that is the whole text or stands first or last, so
    ''' AND cats becomes and cats. Only exact upper case is touched, and the Mid$ assignment changes
    ''' the letters in place.
    ''' </summary>
    Private Function ConvertLeadingTrailingANDORNOT(ByVal sString As String) As String

#Region " Definitions"

        Dim sLeft4 As String
        Dim sRight4 As String
        Dim sLeft3 As String
        Dim sRight3 As String

#End Region

#Region ""


        sString = Trim(sString)

        Select Case Len(sString)

            Case Is = 2
                If sString = "OR" Then sString = "or"
            Case Is = 3
                If sString = "AND" Then sString = "and"
                If sString = "NOT" Then sString = "not"
            Case Else
                sLeft4 = Left$(sString, 4)
                If sLeft4 = "NOT " Or sLeft4 = "AND " Then Mid$(sString, 1, Len(sLeft4)) = LCase$(sLeft4)

                sLeft3 = Left$(sString, 3)
                If sLeft3 = "OR " Then Mid$(sString, 1, Len(sLeft3)) = LCase$(sLeft3)

                sRight4 = Right$(sString, 4)
                If sRight4 = " NOT" Or sRight4 = " AND" Then Mid$(sString, Len(sString) - Len(sRight4) + _
                    1, 4) = LCase$(sRight4)

                sRight3 = Right$(sString, 3)
                If sRight3 = " OR" Then Mid$(sString, Len(sString) - Len(sRight3) + 1, 3) = LCase$(sRight3)

        End Select

        ConvertLeadingTrailingANDORNOT = sString

#End Region

    End Function

#End Region


#Region " Routine 10 - Scrub input string, filter out all crap"

    ''' <summary>
    ''' Keeps only characters found in sAllowableCharacters, then trims. Empty input gives an empty
    ''' string.
    ''' </summary>
    Private Function ScrubInputInitial(ByVal sString As String) As String

#Region " Definitions"

        Dim iCharacterCounter As Integer
        Dim sSingleCharacter As String
        Dim sOutputString As String

        sOutputString = ""

#End Region

#Region ""

        If Len(sString) > 0 Then
            For iCharacterCounter = 1 To Len(sString)
                sSingleCharacter = Mid$(sString, iCharacterCounter, 1)
                If InStr(sAllowableCharacters, sSingleCharacter) <> 0 Then
                    sOutputString = sOutputString & sSingleCharacter
                End If
            Next iCharacterCounter
        End If

        sString = Trim(sOutputString)

        ScrubInputInitial = sString

#End Region

    End Function

#End Region


#Region " Routine 10.1 - Scrub input string, filter out all crap"

    ''' <summary>
    ''' If no character is a letter, digit, space or one of FinalScrubExceptions, the text loses its
    ''' quotes and apostrophes and is wrapped as one quoted phrase, so () becomes "()". Otherwise
    ''' the text is only trimmed.
    ''' </summary>
    Private Function ScrubInputFinal(ByVal sString As String) As String

#Region " Definitions"

        Dim iCharacterCounter As Integer
        Dim sSingleCharacter As String
        Dim bFilter2Chars As Boolean

        bFilter2Chars = False

#End Region

#Region ""

        sString = Trim(sString)
        If Len(sString) > 0 Then
            For iCharacterCounter = 1 To Len(sString)
                sSingleCharacter = Mid$(sString, iCharacterCounter, 1)
                If IsCharacter(sSingleCharacter, aFilterChars(FilterChars.FinalScrubExceptions)) = True Then

                    bFilter2Chars = True
                    Exit For

                End If
            Next iCharacterCounter

            If Not bFilter2Chars Then
                sString = Replace(sString, DOUBLE_QUOTE, "")
                sString = Replace(sString, SINGLE_QUOTE, "")
                sString = DOUBLE_QUOTE & sString & DOUBLE_QUOTE
            End If

        End If

        ScrubInputFinal = sString

#End Region

    End Function

#End Region


#Region " Routine 10.2 - Scrub input string, filter out all crap"

    ''' <summary>
    ''' Removes single letters standing alone, ignoring case, but returns the original text if
    ''' anything else is left. The net effect is that a token made only of single letters, such as a
    ''' or the phrase a b, becomes empty. Single digits count as something left.
    ''' </summary>
    Private Function ScrubSingleChars(ByVal sString As String) As String

#Region " Definitions"

        Dim iCounter As Integer
        Dim iLocation As Integer
        Dim sOriginalString As String

#End Region

#Region ""

        iCounter = Asc("A")
        sOriginalString = sString
        ' Two leading spaces are added because each removal cuts the space before the letter and
        ' the letter itself, keeping the space after it. That lets letters in a row, such as a b,
        ' each be found in turn. iCounter only advances once the current letter is gone.
        sString = Space(2) & sString & Space(1)


        While iCounter <= Asc("Z")
            iLocation = InStr(sString, Space(1) & Chr(iCounter) & Space(1), _
                vbTextCompare)

            If iLocation > 0 Then
                sString = Left$(sString, iLocation - 1) & Mid$(sString, iLocation + 2)
            Else
                iCounter = iCounter + 1
            End If

        End While

        sString = Trim(sString)
        If Len(sString) > 0 Then sString = sOriginalString
        ScrubSingleChars = sString

#End Region

    End Function

#End Region


#Region " Routine 11 - Insert AND wherever there is a space which is not in quotes"

    ''' <summary>
    ''' Spaces outside quotes are first marked with Chr(3) and then replaced with  AND , so spaces
    ''' inside quoted phrases stay. Two spaces in a row yield two ANDs with nothing between them,
    ''' which the tokenizer and CheckTokenArray reduce to one.
    ''' </summary>
    Private Function InsertANDs(ByVal sString As String) As String

#Region " Definitions"

        Dim iStringLoop As Integer
        Dim bEscaped As Boolean

        bEscaped = False

#End Region

#Region ""

        For iStringLoop = 1 To Len(sString)

            If Mid$(sString, iStringLoop, 1) = DOUBLE_QUOTE Then
                bEscaped = Not (bEscaped)
            End If

            If bEscaped = False And Mid$(sString, iStringLoop, 1) = Space(1) Then
                Mid(sString, iStringLoop, 1) = Chr(QUOTE_SPACE_FILL_CHAR)
            End If

        Next iStringLoop

        sString = Replace(sString, Chr(QUOTE_SPACE_FILL_CHAR), " AND ")
        InsertANDs = sString

#End Region

    End Function

#End Region


#Region " Routine 12 - Fill in the token array from the input sentence, count tokens"
    ''' <summary>
    ''' Splits the text on spaces outside quotes into rows of sArray. ( and ) become paren tokens,
    ''' and exact AND, OR and NOT become operators. Any other piece is spell-checked, stripped by
    ''' ScrubWord and ScrubSingleChars, and stored as a Word unless it is empty or a stop word. A
    ''' quoted phrase such as "north sea" stays one Word without its quotes. Returns the last filled
    ''' index, or -1 for none.
    ''' </summary>
    Private Function FillTokenArray(ByVal sString As String, ByRef sArray(,) As String, _
        ByVal intMaxTokens As Integer) As Integer

#Region " Definitions"

        Dim iCharPointer As Integer                'Points to char after current char
        Dim iTokenCounter As Integer               'Next work in array
        Dim sSingleChar As String
        Dim sToken As String

        iCharPointer = 0
        iTokenCounter = 0
        sSingleChar = ""
        sToken = ""
        Dim bInDoubleQuotes As Boolean = False

#End Region

#Region ""

        'Fill in Token array
        'Merge strings included in double quotes if for example you type in
        '"caspian sea" i tell the database to search for whole word tokens.
        sString = sString & Chr(END_CHAR)

        ' Reading stops at the Chr(END_CHAR) appended above, which also flushes the last piece, or
        ' once intMaxTokens rows are filled. Any remaining text is dropped.
        While (sSingleChar <> Chr(END_CHAR)) And (iTokenCounter < intMaxTokens)

            iCharPointer = iCharPointer + 1                                                                             'Get the next character and everystage
            sSingleChar = Mid$(sString, iCharPointer, 1)

            ' The quote flag flips before the test below. An opening quote is therefore appended
            ' to the phrase, and a closing quote falls through to the flush branch, where
            ' ScrubWord removes the opening quote.
            If (sSingleChar = DOUBLE_QUOTE) Then
                bInDoubleQuotes = Not (bInDoubleQuotes)
            End If

            If (bInDoubleQuotes = False) Then                                                                           'If we are not in double quotes keep on chugging


                Select Case sSingleChar

                    Case LEFT_PAREN

                        ' Any text not yet flushed is discarded here. SpaceOutParens normally puts
                        ' a space before each parenthesis, so that text is usually empty.
                        sArray(iTokenCounter, TokenColumns.ActualText) = sSingleChar
                        sArray(iTokenCounter, TokenColumns.Token) = CStr(Tokens.LeftParen)
                        iTokenCounter = iTokenCounter + 1
                        sToken = ""

                    Case RIGHT_PAREN

                        ' Text before ) is stored as a Word even when empty; CheckTokenArray later
                        ' marks empty words for removal.
                        sToken = Trim(Replace(sToken, DOUBLE_QUOTE, ""))
                        sArray(iTokenCounter, TokenColumns.ActualText) = sToken
                        sArray(iTokenCounter, TokenColumns.Token) = CStr(Tokens.Word)
                        iTokenCounter = iTokenCounter + 1
                        sArray(iTokenCounter, TokenColumns.ActualText) = RIGHT_PAREN
                        sArray(iTokenCounter, TokenColumns.Token) = CStr(Tokens.RightParen)
                        iTokenCounter = iTokenCounter + 1
                        sToken = ""

                    Case Space(1), Chr(END_CHAR), DOUBLE_QUOTE

                        ' Upper-cased only when bIgnoreCaseInLogicals is set; otherwise lower-case
                        ' and, or and not stay words.
                        sToken = ConvertLogicals2UpperCase(sToken, bIgnoreCaseInLogicals)

                        Select Case sToken

                            Case "AND"
                                sArray(iTokenCounter, TokenColumns.ActualText) = sToken
                                sArray(iTokenCounter, TokenColumns.Token) = CStr(Tokens.AndToken)
                                sToken = ""
                                iTokenCounter = iTokenCounter + 1

                            Case "OR"
                                sArray(iTokenCounter, TokenColumns.ActualText) = sToken
                                sArray(iTokenCounter, TokenColumns.Token) = CStr(Tokens.OrToken)
                                sToken = ""
                                iTokenCounter = iTokenCounter + 1

                            Case "NOT"
                                sArray(iTokenCounter, TokenColumns.ActualText) = sToken
                                sArray(iTokenCounter, TokenColumns.Token) = CStr(Tokens.NotToken)
                                sToken = ""
                                iTokenCounter = iTokenCounter + 1

                            Case Else

                                ' Order: spelling replacement first, then character scrubbing, and
                                ' the stop-word test last, on the corrected and scrubbed text.
                                sToken = SpellCheck1Word(sToken)
                                sToken = ScrubWord(sToken)
                                sToken = ScrubSingleChars(sToken)
                                If Len(sToken) > 0 Then
                                    If IsStopWord(sToken, aStopWordsRead) = False Then
                                        sArray(iTokenCounter, TokenColumns.ActualText) = sToken
                                        sArray(iTokenCounter, TokenColumns.Token) = CStr(Tokens.Word)
                                        iTokenCounter = iTokenCounter + 1
                                    Else
                                        ' Stop words are counted and listed for GetFoundStopWords
                                        ' and HasFoundStopWords, but get no row.
                                        aStopWordsFound.Add(sToken)
                                        iFoundStopWords = iFoundStopWords + 1
                                    End If
                                End If
                                sToken = ""
                            End Select

                    Case Else

                        sToken = sToken & sSingleChar

                End Select

            Else
                sToken = sToken & sSingleChar
            End If
            End While

        ' Turns the number of filled rows into the index of the last one.
        iTokenCounter = iTokenCounter - 1

        Return iTokenCounter

#End Region

    End Function

#End Region


#Region " Routine 12.1: -  CheckTokenArrayParens"
    ''' <summary>
    ''' Parentheses only count when an OR or NOT is present; otherwise every parenthesis is marked
    ''' SkipParens. With exactly one extra right paren, a ( is inserted at the front; with exactly
    ''' one extra left paren, a ) is appended at the end. A larger imbalance, a ) before its (, or
    ''' too many parens discards them all. Kept groups that are empty, or hold a single word, lose
    ''' their parens.
    ''' </summary>
    Private Sub CheckTokenArrayParens(ByRef sArray(,) As String, ByRef iTokens As Integer)

#Region " Definitions"

        Dim iTokenLoop As Integer
        Dim bLeftRightTest As Boolean
        Dim bBalancedParens As Boolean
        Dim iParensToAdd As Integer

        iParensToAdd = 0
        bBalancedParens = True
        bLeftRightTest = True

#End Region

#Region ""

        If CountORNOTs(sArray, iTokens) > 0 Then
            If CountParens(sArray, iTokens, iParensToAdd, bLeftRightTest) > 0 Then
                Select Case iParensToAdd
                    Case 0
                        bBalancedParens = bLeftRightTest
                    Case -1
                        iTokens = iTokens + 1
                        InsertTokenAndText(sArray, 0, LEFT_PAREN, Tokens.LeftParen)
                        bInputParensChanged = True
                    Case 1
                        iTokens = iTokens + 1
                        sArray(iTokens, TokenColumns.Token) = CStr(Tokens.RightParen)
                        sArray(iTokens, TokenColumns.ActualText) = RIGHT_PAREN
                        bInputParensChanged = True
                    Case TOO_MANY_PARENS
                        bBalancedParens = False
                    Case Else
                        bBalancedParens = False
                End Select
            Else
                bBalancedParens = False
            End If
        Else
            bBalancedParens = False
        End If


        If bBalancedParens = True Then

            ' Looks up to two rows past iTokens; those reads find the NULEntry rows written by
            ' ResetArray.
            For iTokenLoop = 0 To iTokens

                If CTkn(sArray(iTokenLoop, TokenColumns.Token)) = Tokens.LeftParen _
                    And CTkn(sArray(iTokenLoop + 1, TokenColumns.Token)) = Tokens.RightParen Then
                    sArray(iTokenLoop, TokenColumns.Token) = Tokens.SkipParens
                    sArray(iTokenLoop + 1, TokenColumns.Token) = Tokens.SkipParens
                    bInputParensChanged = True
                End If

                If CTkn(sArray(iTokenLoop, TokenColumns.Token)) = Tokens.LeftParen _
                    And CTkn(sArray(iTokenLoop + 1, TokenColumns.Token)) = Tokens.Word And _
                    CTkn(sArray(iTokenLoop + 2, TokenColumns.Token)) = Tokens.RightParen Then
                    sArray(iTokenLoop, TokenColumns.Token) = Tokens.SkipParens
                    sArray(iTokenLoop + 2, TokenColumns.Token) = Tokens.SkipParens
                    bInputParensChanged = True
                End If

            Next iTokenLoop

        Else

            For iTokenLoop = 0 To iTokens
                If CTkn(sArray(iTokenLoop, TokenColumns.Token)) = Tokens.LeftParen _
                    Or CTkn(sArray(iTokenLoop, TokenColumns.Token)) = Tokens.RightParen Then
                    sArray(iTokenLoop, TokenColumns.Token) = Tokens.SkipParens
                    bInputParensChanged = True
                End If
            Next iTokenLoop

        End If


#End Region

    End Sub

#End Region


#Region " Routine 12.1.1: -  CountParens"

    ''' <summary>
    ''' Returns the total number of paren tokens. Through iPBalance it also returns left minus
    ''' right, so ( a OR b gives 1. bLR turns false if the running balance ever drops below zero.
    ''' </summary>
    Private Function CountParens(ByRef sArray(,) As String, ByVal nTokens As Integer, _
                                 ByRef iPBalance As Integer, ByRef bLR As Boolean) As Integer

#Region " Definitions"

        Dim iToken As Integer
        Dim iTotalLeftParens As Integer
        Dim iTotalRightParens As Integer
        Dim iTotalParens As Integer

        iTotalRightParens = 0
        iTotalLeftParens = 0
        iPBalance = 0
        iTotalParens = 0
        bLR = True

#End Region

#Region ""

        For iToken = 0 To nTokens
            If CTkn(sArray(iToken, TokenColumns.Token)) = Tokens.LeftParen Then iTotalLeftParens = iTotalLeftParens + 1
            If CTkn(sArray(iToken, TokenColumns.Token)) = Tokens.RightParen Then iTotalRightParens = iTotalRightParens + 1
        Next iToken

        iTotalParens = iTotalLeftParens + iTotalRightParens

        If iTotalLeftParens < MAX_PARENS Or iTotalRightParens < MAX_PARENS Then

            For iToken = 0 To nTokens
                If CTkn(sArray(iToken, TokenColumns.Token)) = Tokens.LeftParen Then iPBalance = iPBalance + 1
                If CTkn(sArray(iToken, TokenColumns.Token)) = Tokens.RightParen Then
                    iPBalance = iPBalance - 1
                    If iPBalance < 0 Then bLR = False
                End If
            Next iToken
        Else
            iPBalance = TOO_MANY_PARENS
        End If

        Return iTotalParens

#End Region

    End Function

#End Region


#Region " Routine 12.1.2: -  CountORNOTs"
    ''' <summary>
    ''' Counts OR and NOT rows from 0 to nTokens; AND rows are not counted.
    ''' </summary>
    Private Function CountORNOTs(ByRef sArray(,) As String, ByVal nTokens As Integer) As Integer

#Region " Definitions"

        Dim iToken As Integer
        Dim iORNOT As Integer

        iORNOT = 0

#End Region

#Region ""

        For iToken = 0 To nTokens
            If CTkn(sArray(iToken, TokenColumns.Token)) = Tokens.OrToken Or _
                CTkn(sArray(iToken, TokenColumns.Token)) = Tokens.NotToken Then
                iORNOT = iORNOT + 1
            End If
        Next iToken

        Return iORNOT

#End Region

    End Function

#End Region


#Region " Routine 12.2: -  ConsolidateTokenArray"

    ''' <summary>
    ''' Removes every row whose code is above SkipTokenBegin by shifting later rows up one, writing
    ''' NULEntry at the end, then recounting. The test also matches NULEntry (999). A row shifted
    ''' into the current slot is not retested in the same pass; the caller loops while this returns
    ''' true, so a later pass handles it.
    ''' </summary>
    Private Function ConsolidateTokenArray(ByRef sArray(,) As String, ByRef iTokens As Integer) As Boolean

#Region " Definitions"

        Dim iToken As Integer
        Dim iDroppedTokens As Integer
        Dim iBubbleCounter As Integer                       'Two loop counters

        iDroppedTokens = 0

#End Region

#Region ""

        For iToken = 0 To iTokens
            If CTkn(sArray(iToken, TokenColumns.Token)) > Tokens.SkipTokenBegin Then
                For iBubbleCounter = iToken To iTokens - iDroppedTokens
                    sArray(iBubbleCounter, TokenColumns.Token) = _
                        sArray(iBubbleCounter + 1, TokenColumns.Token)
                    sArray(iBubbleCounter, TokenColumns.ActualText) = _
                        sArray(iBubbleCounter + 1, TokenColumns.ActualText)
                Next iBubbleCounter
                sArray(iBubbleCounter, TokenColumns.Token) = Tokens.NULEntry
                sArray(iBubbleCounter, TokenColumns.ActualText) = ""
                iDroppedTokens = iDroppedTokens + 1
            End If
        Next iToken

        iTokens = CountTotalTokens(sArray)


        Return iDroppedTokens <> 0

#End Region

    End Function

#End Region


#Region " Routine 12.3: -  InsertTokenAndText"

    ''' <summary>
    ''' Shifts rows iIndex to iMaxTokens-1 down by one, overwriting row iMaxTokens, then writes the
    ''' new row at iIndex. The code is stored as text, like every Token column.
    ''' </summary>
    Private Sub InsertTokenAndText(ByRef sArray(,) As String, ByVal iIndex As Integer, _
        ByVal sActualText As String, ByVal iToken As Integer)

#Region " Definitions"

        Dim i As Integer

#End Region

#Region ""

        For i = iMaxTokens - 1 To iIndex Step -1
            sArray(i + 1, TokenColumns.ActualText) = sArray(i, TokenColumns.ActualText)
            sArray(i + 1, TokenColumns.Token) = sArray(i, TokenColumns.Token)
        Next i

        sArray(iIndex, TokenColumns.ActualText) = sActualText
        sArray(iIndex, TokenColumns.Token) = CStr(iToken)

#End Region

    End Sub

#End Region


#Region " Routine 12.4: -  CheckTokenArray"

    ''' <summary>
    ''' Marks redundant operators with SkipToken without removing them; ConsolidateTokenArray does
    ''' the removal. A leading or trailing operator goes, and so does one right after ( or right
    ''' before ). Of two adjacent AND/OR rows, the OR of an OR AND pair survives; otherwise the
    ''' first goes. A logical row after NOT goes. A NOT between ( and a word or ( goes. An empty
    ''' word goes.
    ''' </summary>
    Private Sub CheckTokenArray(ByRef sArray(,) As String, ByVal iTokens As Integer)

#Region " Definitions"

        Dim iToken As Integer
        Dim iFirstWord As Integer
        Dim iLastWord As Integer
        Dim iPreviousLogicalToken As Integer

        iPreviousLogicalToken = Tokens.NULEntry

#End Region

#Region ""

        Call GetFirstAndLastWords(sArray, iTokens, iFirstWord, iLastWord)

        For iToken = 0 To iTokens

            If iToken = 0 Then
                If IsLogicalTokenANDORNOT(CTkn(sArray(iToken, TokenColumns.Token))) Then
                    sArray(iToken, TokenColumns.Token) = Tokens.SkipToken
                End If
                If IsLogicalTokenANDORNOT(CTkn(sArray(iToken, TokenColumns.Token))) Then
                    iPreviousLogicalToken = CTkn(sArray(iToken, TokenColumns.Token))
                End If
            End If


            If CTkn(sArray(iToken, TokenColumns.Token)) = Tokens.LeftParen _
                And CTkn(sArray(iToken + 1, TokenColumns.Token)) = Tokens.NotToken And _
                (CTkn(sArray(iToken + 2, TokenColumns.Token)) = Tokens.Word Or _
                CTkn(sArray(iToken + 2, TokenColumns.Token)) = Tokens.LeftParen) Then
                sArray(iToken + 1, TokenColumns.Token) = Tokens.SkipToken
            End If

            If CTkn(sArray(iToken, TokenColumns.Token)) = Tokens.Word And _
                Len(Trim(sArray(iToken, TokenColumns.ActualText))) = 0 Then
                sArray(iToken, TokenColumns.Token) = Tokens.SkipToken
            End If

            ' Example: cat AND OR AND dog, produced by InsertANDs. The AND before OR is marked
            ' here, then the AND after OR, leaving cat OR dog.
            If (IsLogicalTokenANDOR(sArray(iToken, TokenColumns.Token)) = True) And _
                (IsLogicalTokenANDOR(sArray(iToken + 1, TokenColumns.Token))) = True Then
                If CTkn(sArray(iToken, TokenColumns.Token)) = Tokens.OrToken And _
                    CTkn(sArray(iToken + 1, TokenColumns.Token)) = Tokens.AndToken Then
                    sArray(iToken + 1, TokenColumns.Token) = Tokens.SkipToken
                Else
                    sArray(iToken, TokenColumns.Token) = Tokens.SkipToken
                End If
            End If

            If CTkn(sArray(iToken, TokenColumns.Token)) = Tokens.NotToken And _
                CTkn(sArray(iToken + 1, TokenColumns.Token)) = Tokens.AndToken Then
                sArray(iToken + 1, TokenColumns.Token) = Tokens.SkipToken
            End If

            If CTkn(sArray(iToken, TokenColumns.Token)) = Tokens.NotToken And _
                CTkn(sArray(iToken + 1, TokenColumns.Token)) = Tokens.OrToken Then
                sArray(iToken + 1, TokenColumns.Token) = Tokens.SkipToken
            End If

            If CTkn(sArray(iToken, TokenColumns.Token)) = Tokens.NotToken And _
                CTkn(sArray(iToken + 1, TokenColumns.Token)) = Tokens.NotToken Then
                sArray(iToken + 1, TokenColumns.Token) = Tokens.SkipToken
            End If

            ' iPreviousLogicalToken remembers the last operator seen, so a NOT right after an OR
            ' is dropped. With ANDs between them this only happens on a later round, once those
            ' ANDs are gone, so a OR NOT b ends as a OR b.
            If CTkn(sArray(iToken, TokenColumns.Token)) = Tokens.NotToken And _
                iPreviousLogicalToken = Tokens.OrToken Then
                sArray(iToken, TokenColumns.Token) = Tokens.SkipToken
            End If

            If CTkn(sArray(iToken, TokenColumns.Token)) = Tokens.LeftParen _
                And IsLogicalTokenANDOR(CTkn(sArray(iToken + 1, TokenColumns.Token))) Then
                sArray(iToken + 1, TokenColumns.Token) = Tokens.SkipToken
            End If

            If IsLogicalTokenANDORNOT(CTkn(sArray(iToken, TokenColumns.Token))) _
                And CTkn(sArray(iToken + 1, TokenColumns.Token)) = Tokens.RightParen Then
                sArray(iToken, TokenColumns.Token) = Tokens.SkipToken
            End If

            If iToken = iTokens And _
                IsLogicalTokenANDORNOT(CTkn(sArray(iToken, TokenColumns.Token))) Then
                sArray(iToken, TokenColumns.Token) = Tokens.SkipToken
            End If

            ' The remembered operator survives words and parens but is cleared by any other row,
            ' such as one already marked skip.
            If IsLogicalTokenANDORNOT(CTkn(sArray(iToken, TokenColumns.Token))) Then
                iPreviousLogicalToken = CTkn(sArray(iToken, TokenColumns.Token))
            ElseIf iToken > 0 And iPreviousLogicalToken <> Tokens.NULEntry _
                And Not (IsParenToken(CTkn(sArray(iToken, TokenColumns.Token)))) _
                And Not (CTkn(sArray(iToken, TokenColumns.Token)) = Tokens.Word) Then
                iPreviousLogicalToken = Tokens.NULEntry
            End If

        Next iToken

#End Region

    End Sub

#End Region


#Region " Routine 12.5: -  CountTotalTokens"

    ''' <summary>
    ''' Scans down from the top row to the first row that is not NULEntry and returns its index. An
    ''' all-NULEntry array gives -1, because each of the 4097 rows subtracts one from
    ''' MAX_SPELLING_WORDS.
    ''' </summary>
    Private Function CountTotalTokens(ByRef sArray(,) As String) As Integer

#Region " Definitions"

        Dim iCounter As Integer
        Dim iTotalTokens As Integer

        iTotalTokens = MAX_SPELLING_WORDS

#End Region

#Region ""


        For iCounter = MAX_SPELLING_WORDS To 0 Step -1
            If CTkn(sArray(iCounter, TokenColumns.Token)) = Tokens.NULEntry Then
                iTotalTokens = iTotalTokens - 1
            Else
                Exit For
            End If
        Next iCounter

        CountTotalTokens = iTotalTokens

#End Region

    End Function

#End Region


#Region " Routine 12.6: -  CountWordTokens"

    ''' <summary>
    ''' Counts Word rows over the whole array, not just up to the token count.
    ''' </summary>
    Private Function CountWordTokens(ByRef sArray(,) As String) As Integer

#Region " Definitions"

        Dim iWords As Integer
        Dim iToken As Integer

        iWords = 0

#End Region

#Region ""

        For iToken = 0 To MAX_SPELLING_WORDS

            If CTkn(sArray(iToken, TokenColumns.Token)) = Tokens.Word _
                And Len(sArray(iToken, TokenColumns.Token)) > 0 Then
                iWords = iWords + 1
            End If

        Next iToken

        CountWordTokens = iWords

#End Region

    End Function

#End Region


#Region " Routine 13 - Build SQL clause with all the tokens and words"

    ''' <summary>
    ''' Writes each row below SkipTokenBegin in order. A Word becomes field, data prefix, text and
    ''' data suffix; ( is written as is; ) loses the space before it; an operator becomes its text
    ''' plus a space. Under SQL Server with field Title, cat AND dog gives Title LIKE '%cat%' AND
    ''' Title LIKE '%dog%' after a leading space. Operators come out in upper case, since only that
    ''' form was tokenized as an operator.
    ''' </summary>
    Private Function BuildSQLClause(ByRef sArray(,) As String, ByRef iCount As Integer,
        ByVal sSearchField As String) As String


#Region " Definitions"

        Dim iToken As Integer
        Dim sReturnString As String                                                                                     'This function converts the token and word pairs from the sArray() to SQL syntax

        sReturnString = Space(1)

        ' Under IndexingServices the data prefix and suffix fields are overwritten with double
        ' quotes. They stay that way until AddLeadingAndTrailingSpaces or the SQLData setters
        ' change them.
        If iDatabaseBrand = DatabaseTypes.IndexingServices Then
            sSQLDataPrefix = DOUBLE_QUOTE
            sSQLDataSuffix = DOUBLE_QUOTE & Space(1)
        End If

#End Region

#Region ""

        For iToken = 0 To iCount
            If CTkn(sArray(iToken, TokenColumns.Token)) < Tokens.SkipTokenBegin Then
                Select Case CTkn(sArray(iToken, TokenColumns.Token))
                    Case Tokens.Word
                        sReturnString = sReturnString & sSearchField & sSQLDataPrefix _
                            & sArray(iToken, TokenColumns.ActualText) & sSQLDataSuffix
                    Case Tokens.LeftParen
                        sReturnString = sReturnString & LEFT_PAREN
                    Case Tokens.RightParen
                        sReturnString = RTrim(sReturnString)
                        sReturnString = sReturnString & RIGHT_PAREN & Space(1)
                    Case Else
                        sReturnString = sReturnString & sArray(iToken, TokenColumns.ActualText) & Space(1)
                End Select
            End If

        Next iToken

        Return sReturnString

#End Region

    End Function

#End Region


#Region " Routine 14 - Convert token text to token number"

    ''' <summary>
    ''' Token codes are stored as strings in the array; CInt turns them back into numbers for
    ''' comparison.
    ''' </summary>
    Private Function CTkn(ByVal sString As String) As Integer

        Return CInt(sString)

    End Function

#End Region


#Region " Routine 13.1: -  IsParenToken"

    Private Function IsParenToken(ByVal iToken As Integer) As Boolean

#Region ""

        If (iToken = Tokens.LeftParen) Or (iToken = Tokens.RightParen) Then
            Return True
        Else : Return False : End If


#End Region

    End Function

#End Region


#Region " Routine 13.2: -  IsLogicalTokenANDOR"

    Private Function IsLogicalTokenANDOR(ByVal iToken As Integer) As Boolean

#Region ""

        If (iToken = Tokens.AndToken Or iToken = Tokens.OrToken) Then
            Return True
        Else : Return False : End If

#End Region

    End Function

#End Region


#Region " Routine 13.3: -  IsLogicalTokenANDORNOT"

    Private Function IsLogicalTokenANDORNOT(ByVal iToken As Integer) As Boolean


#Region ""

        If (iToken = Tokens.AndToken Or iToken = Tokens.OrToken Or iToken = Tokens.NotToken) Then
            Return True
        Else : Return False : End If

#End Region

    End Function

#End Region


#Region " Routine 13.4: -  ConvertLogicals2UpperCase"

    Private Function ConvertLogicals2UpperCase(ByVal sString As String, _
        ByVal bChange As Boolean) As String

#Region " Definitions"

        Dim sReturnedString As String         'Initial
#End Region

#Region ""
        sReturnedString = sString
        ' Upper-cases only when bChange is true; the text is otherwise returned unchanged.
        If bChange = True Then : sReturnedString = UCase$(sString) : End If
        ConvertLogicals2UpperCase = sReturnedString

#End Region

    End Function

#End Region


#Region " Routine 13.5: -  IsStopWords"

    ''' <summary>
    ''' Lower-cases and trims the word, then compares it with each entry up to the first empty slot.
    ''' An array that was never loaded holds no entries and matches nothing.
    ''' </summary>
    Private Function IsStopWord(ByVal sString As String, ByRef sArray() As String) As Boolean

#Region " Definitions"

        Dim iIndex As Integer           'Current index

#End Region

#Region ""

        iIndex = 0
        IsStopWord = False

        If Len(sString) > 0 Then

            sString = Trim(LCase(sString))

            While Len(sArray(iIndex)) > 0

                If sString = sArray(iIndex) Then
                    IsStopWord = True
                    Exit While
                End If
                iIndex = iIndex + 1

            End While

        End If

#End Region

    End Function

#End Region


#Region " Routine 13.6: -  GetFirstAndLastWords locations of words"

    ''' <summary>
    ''' Returns the first and last Word row indexes. With no words they stay Int32.MaxValue and
    ''' Int32.MinValue.
    ''' </summary>
    Private Sub GetFirstAndLastWords(ByVal sArray(,) As String, ByVal iTokens As Integer, _
        ByRef iFirst As Integer, ByRef iLast As Integer)

#Region " Definitions"

        Dim iToken As Integer

#End Region

#Region ""

        iFirst = Int32.MaxValue

        iLast = Int32.MinValue

        For iToken = 0 To iTokens
            If CTkn(sArray(iToken, TokenColumns.Token)) = Tokens.Word Then
                If iToken > iLast Then iLast = iToken
                If iToken < iFirst Then iFirst = iToken
            End If
        Next iToken

#End Region

    End Sub

#End Region


#Region " Routine 13.7: -  GetTokenArrayString"

    ''' <summary>
    ''' Joins the ActualText of every row with dots, so cat AND dog gives .cat.AND.dog. An empty
    ''' array gives a lone dot.
    ''' </summary>
    Private Function GetTokenArrayString(ByVal sArray(,) As String) As String

#Region " Definitions"

        Dim iToken As Integer
        Dim iTotalTokens As Integer             'Local total tokens

#End Region

#Region ""

        iTotalTokens = CountTotalTokens(sArray)
        GetTokenArrayString = "."
        For iToken = 0 To iTotalTokens
            GetTokenArrayString = GetTokenArrayString & sArray(iToken, TokenColumns.ActualText) & "."
        Next

#End Region

    End Function

#End Region


#Region " Routine 13.8: -  ConvertArrayList2Array"

    ''' <summary>
    ''' Copies items into an existing array, which must be at least as long as the list. Slots past
    ''' the list keep their old values.
    ''' </summary>
    Private Sub ConvertArrayList2Array(ByVal aArrayList As ArrayList, ByRef aArray() As String)

#Region " Definitions"

        Dim iCounter As Integer

#End Region

#Region ""

        For iCounter = 0 To aArrayList.Count - 1
            aArray(iCounter) = CStr(aArrayList(iCounter))
        Next iCounter

#End Region

    End Sub

#End Region


#Region " Routine 13.9: -  DumpTokenArray()"

    ''' <summary>
    ''' Writes the last 146 characters of the raw and scrubbed input, whether nTokens matches the
    ''' recount, and rows from nTokens - MAXIMUM_ALLOWED_TOKENS to two past nTokens, skipping
    ''' negative indexes, to DEBUGLOG.TXT.
    ''' </summary>
    Private Sub DumpTokenArray(ByVal sArray(,) As String, ByVal nTokens As Integer, _
        Optional ByVal sMSG As String = "")

#Region " Definitions"

        Dim iToken As Integer
        Dim iTotalTokens As Integer             'Local total tokens

#End Region

#Region ""

        iTotalTokens = CountTotalTokens(sArray)

        WriteDebugLogFile("- - - - - - - - - - - - " & sMSG)

        WriteDebugLogFile("Last " & MAXIMUM_ALLOWED_TOKENS.ToString _
            & " elements of token array. Right$(146)")
        WriteDebugLogFile("[RAW][" & Right$(sInputStringRaw, 146) & "]")
        WriteDebugLogFile("[SCR][" & Right$(sInputStringScrubbed, 146) & "]")
        If nTokens = iTotalTokens Then
            WriteDebugLogFile("TMATCH[" & nTokens & "]")
        Else
            WriteDebugLogFile("NTOKENS[" & nTokens & "]")
            WriteDebugLogFile("ITOKENS[" & iTotalTokens & "]")
        End If

        For iToken = nTokens - MAXIMUM_ALLOWED_TOKENS To nTokens + 2
            If iToken >= 0 Then WriteDebugLogFile("[" & iToken & "]" & sArray(iToken, _
                                                                               TokenColumns.Token) & ", " & sArray(iToken, TokenColumns.ActualText))
        Next iToken

        WriteDebugLogFile("- - - - - - - - - - - - " & sMSG)

#End Region

    End Sub

#End Region


#Region " Routine 14.1 Write Log File"

    ''' <summary>
    ''' Minimum and above writes a header (time, version, key flags) and the clause. Medium and
    ''' above adds the raw, scrubbed and token text plus the remote address. Maximum adds counts and
    ''' settings. The same text becomes sGoHookDetails. Errors while opening or writing LOGFILE.TXT
    ''' are swallowed, so logging never interrupts a query.
    ''' </summary>
    Private Sub WriteLogFile(ByVal sString As String)


#Region " Definitions"

        Dim iFileHandleForLogFile As Integer
        Dim sTransmissionInputMessage As String
        Dim sTempKeyCodeStrings As String

#End Region

#Region ""
        iFileHandleForLogFile = FreeFile()
        sTransmissionInputMessage = sString

        If iLogFileLevel > LoggingLevel.Disable Then

            sTempKeyCodeStrings = bPaidForProductKey.ToString & "/" & bTestProductKey

            sTransmissionInputMessage = Now.ToString & " " & sVersion & " " & sTempKeyCodeStrings & " " & vbCrLf
            sTransmissionInputMessage = sTransmissionInputMessage & sString & vbCrLf

            If iLogFileLevel >= LoggingLevel.Medium Then
                sTransmissionInputMessage = sTransmissionInputMessage & " [RAW USER INPUT] " _
                     & sInputStringRaw & vbCrLf
                sTransmissionInputMessage = sTransmissionInputMessage & " [SCRUBBED INPUT] " _
                     & sInputStringScrubbed & vbCrLf
                sTransmissionInputMessage = sTransmissionInputMessage & " [FINAL TOKENS  ] " _
                    & sFinalTokens & vbCrLf
                sTransmissionInputMessage = sTransmissionInputMessage & " [USR IP ADDRESS] " _
                    & sRemoteAddress & vbCrLf

                If iLogFileLevel >= LoggingLevel.Maximum Then
                    sTransmissionInputMessage = sTransmissionInputMessage & " [MAX TOKENS    ] " _
                                 & iMaxTokens.ToString & vbCrLf
                    sTransmissionInputMessage = sTransmissionInputMessage & " [TOKEN COUNT   ] " _
                                                      & (iTokenCount + 1).ToString & vbCrLf
                    sTransmissionInputMessage = sTransmissionInputMessage & " [WORD COUNT    ] " _
                                                        & iWordCount.ToString & vbCrLf

                    sTransmissionInputMessage = sTransmissionInputMessage & " [DBASE RECORDS ] " _
                                                        & lTotalDBRecords.ToString("##,###,###,###") & vbCrLf
                    sTransmissionInputMessage = sTransmissionInputMessage & " [DEFAULT SEARCH] " _
                        & sDefaultSearchWord & vbCrLf

                    sTransmissionInputMessage = sTransmissionInputMessage & " [MAJOR PROBS   ] " _
                        & bMajorInputProblem.ToString & vbCrLf

                    sTransmissionInputMessage = sTransmissionInputMessage & " [() CHANGED?   ] " _
                        & bInputParensChanged.ToString & vbCrLf

                    sTransmissionInputMessage = sTransmissionInputMessage & " [" & DOUBLE_QUOTE _
                        & DOUBLE_QUOTE & " CHANGED?   ] " & bInputQuotesChanged.ToString & vbCrLf

                    sTransmissionInputMessage = sTransmissionInputMessage & " [DB FIELDNAME  ] " _
                        & sFieldName & vbCrLf
                    sTransmissionInputMessage = sTransmissionInputMessage _
                        & " [AND OR NOT UC ] " _
                        & (Not bIgnoreCaseInLogicals).ToString & "   "
                    sTransmissionInputMessage = sTransmissionInputMessage & " [and or not LC ] " _
                        & bIgnoreCaseInLogicals.ToString & vbCrLf
                    sTransmissionInputMessage = sTransmissionInputMessage & " [MAX STOP WORDS] " _
                        & MAX_STOP_WORDS.ToString & vbCrLf
                    sTransmissionInputMessage = sTransmissionInputMessage & " [NUM STOP WORDS] " _
                        & iFoundStopWords.ToString & vbCrLf
                    sTransmissionInputMessage = sTransmissionInputMessage & " [STOP FILENAME ] " _
                        & sStopWordFile & vbCrLf
                    sTransmissionInputMessage = sTransmissionInputMessage & " [MAX SPELL WDS ] " _
                        & MAX_SPELLING_WORDS.ToString & vbCrLf
                    sTransmissionInputMessage = sTransmissionInputMessage & " [MISSPELLED WDS] " _
                        & iChangedSpellingWords.ToString & vbCrLf
                    sTransmissionInputMessage = sTransmissionInputMessage _
                        & " [SPELL FILENAME] " & sSpellingWordFile & vbCrLf

                    sTransmissionInputMessage = sTransmissionInputMessage & " [MAX EXPAND *  ] "
                    sTransmissionInputMessage = sTransmissionInputMessage _
                        & iMaxAsteriskExpansion.ToString
                    sTransmissionInputMessage = sTransmissionInputMessage & " [" _
                        & MAX_ASTERISK_EXPANSION.ToString & "]" & vbCrLf


                    sTransmissionInputMessage = sTransmissionInputMessage & " [DATABASE BRAND] "
                    sTransmissionInputMessage = sTransmissionInputMessage _
                        & iDatabaseBrand.ToString
                    ' Indexed by brand; the eight names line up with DatabaseTypes values 0 to 7.
                    sTransmissionInputMessage = sTransmissionInputMessage & ", " _
                        & sDatabaseTypes(iDatabaseBrand) & vbCrLf
                End If
            End If

            sGoHookDetails = sTransmissionInputMessage

            Try
                FileOpen(iFileHandleForLogFile, sCurrentDir & "LOGFILE.TXT", OpenMode.Append, OpenAccess.Write, OpenShare.Shared)
                PrintLine(iFileHandleForLogFile, sTransmissionInputMessage)
                FileClose(iFileHandleForLogFile)
            Catch ex As Exception
            End Try

        End If

#End Region

    End Sub

#End Region


#Region " Routine 14.2 Write Debug Log File"

    ''' <summary>
    ''' Appends one line to DEBUGLOG.TXT in the base directory; errors are swallowed.
    ''' </summary>
    Private Sub WriteDebugLogFile(ByVal sString As String)

#Region " Definitions"

        Dim iFileHandleForDebugFile As Integer

#End Region

#Region ""

        iFileHandleForDebugFile = FreeFile()

        Try
            FileOpen(iFileHandleForDebugFile, sCurrentDir & "DEBUGLOG.TXT", OpenMode.Append, OpenAccess.Write, OpenShare.Shared)
            PrintLine(iFileHandleForDebugFile, sString)
            FileClose(iFileHandleForDebugFile)
        Catch ex As Exception
        End Try

#End Region

    End Sub

#End Region


#Region " Routine 15 - Validate product key code against its stored hash"

    Private Function ValidateProductKeyCode(ByVal sProductKey As String, ByRef bPaid As Boolean) As Boolean

#Region " Definitions"

        Dim sKeyHash As String          'Hex SHA-256 of the key

#End Region

#Region ""

        ' Hashes the trimmed, upper-cased key with SHA-256 and compares the hex text with
        ' PRODUCT_KEY_HASH. Convert.ToHexString produces upper-case hex, the same form as the
        ' constant. The result goes both to bPaid and to the return value.
        sKeyHash = Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(UCase(Trim(sProductKey)))))
        bPaid = (sKeyHash = PRODUCT_KEY_HASH)

        ValidateProductKeyCode = bPaid

#End Region

    End Function

#End Region


#Region " Routine 15.1 - Keep the first words of the input for an unregistered copy"

    ''' <summary>
    ''' Unless both flags are true, keeps only the first UNREGISTERED_MAX_WORDS words, where a word
    ''' starts at a non-space after a space. For a b c d e f g, the sixth word starts at position
    ''' 11, so Left$ keeps 10 characters and RTrim leaves a b c d e.
    ''' </summary>
    Private Function IsValidProductKey(ByVal sString As String, ByVal bPaid As Boolean, _
        ByVal bTest As Boolean) As String

#Region " Definitions"

        Dim iLoop As Integer
        Dim iWords As Integer           'Words seen so far
        Dim sSingleChar As String
        Dim sPreviousChar As String

        iWords = 0
        sPreviousChar = Space(1)

#End Region

#Region ""

        If bPaid = False Or bTest = False Then

            For iLoop = 1 To Len(sString)
                sSingleChar = Mid$(sString, iLoop, 1)
                If sSingleChar <> Space(1) And sPreviousChar = Space(1) Then
                    iWords = iWords + 1
                    If iWords > UNREGISTERED_MAX_WORDS Then
                        sString = RTrim(Left$(sString, iLoop - 1))
                        Exit For
                    End If
                End If
                sPreviousChar = sSingleChar
            Next iLoop

        End If

        IsValidProductKey = sString

#End Region

    End Function

#End Region

#End Region

    ''' <summary>
    ''' Column indexes of the iAsterisks table used by ConvertAsterisks and CountAsterisks.
    ''' </summary>
    Private Enum AsteriskColumns As Integer

        Index
        BeginOrEnd

    End Enum

#Region " Enum 1: -  DatabaseTypes"

    ''' <summary>
    ''' MaximumDBTypes is another name for Oracle (4), so Future1, Future2 and Unknown continue at
    ''' 5, 6 and 7. DatabaseBrand rejects those three.
    ''' </summary>
    Public Enum DatabaseTypes As Integer

        IndexingServices
        MicrosoftSQLServer
        MySQL
        SQLite
        Oracle
        MaximumDBTypes = Oracle
        Future1
        Future2
        Unknown

    End Enum

#End Region


#Region " Enum 2: -  FilterChars"

    ''' <summary>
    ''' Starts at 1, so these names index aFilterChars past ALLOWABLE_CHARS_ALL at index 0.
    ''' </summary>
    Private Enum FilterChars As Integer

        Normal = 1
        CharsOnly
        NumbersOnly
        FinalScrubExceptions

    End Enum

#End Region


#Region " Enum 3: -  LoggingLevel"

    ''' <summary>
    ''' WriteLogFile compares against these thresholds with &gt;=, so levels between them act like
    ''' the level below.
    ''' </summary>
    Public Enum LoggingLevel As Integer

        Disable = 0
        Minimum = 1
        Medium = 3
        Maximum = 5

    End Enum

#End Region

    Private Enum SpellingColumns As Integer

        Misspelled
        CorrectSpelling

    End Enum

#Region " Enum 4: -  TokenColumns"

    ''' <summary>
    ''' ActualText is column 0 and Token is column 1; OtherIndex is another name for column 1.
    ''' </summary>
    Private Enum TokenColumns As Integer

        ActualText
        Token
        OtherIndex = 1

    End Enum

#End Region


#Region " Enum 5: -  Tokens"

    ''' <summary>
    ''' Codes below SkipTokenBegin are real tokens that BuildSQLClause writes. Codes above it are
    ''' removed by ConsolidateTokenArray. NULEntry marks unused rows, and CountTotalTokens looks for
    ''' it.
    ''' </summary>
    Private Enum Tokens As Integer

        Word = 1
        LeftParen
        RightParen
        AndToken = 50
        OrToken
        NotToken
        SkipTokenBegin = 90
        SkipParens
        SkipWords
        SkipLogicalToken = 98
        SkipToken
        NULEntry = 999

    End Enum

#End Region

    Private sDatabaseTypes() As String = {"Indexing Services", "MicrosoftSQLServer", "MySQL", "SQLite", "Oracle", "Future1", "Future2", "Unknown"}

End Class
