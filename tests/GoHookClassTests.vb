''' <summary>
''' Tests that pin how GoHookClass turns a typed search phrase into a SQL condition or a whole SQL
''' statement, checked as exact strings including the single spaces that pad each clause. Most tests
''' take a SQL Server object on field Title from NewGoHook, set properties, call SQLClause and then
''' read status properties such as HaveParensChanged, HasInputCharacters, WordCount or the found
''' stop words, which the assertions treat as describing the latest call. File loaders are handed
''' temp files that are deleted right after the load call, so any later assertion relies on what the
''' load kept in memory. The two logging tests delete the shared log file in the base directory
''' before running.
''' </summary>
Public Class GoHookClassTests

#Region " Definitions"

    ''' <summary>
    ''' Holds the brand's enum value as an Integer, and the tests assign it to DatabaseBrand in that
    ''' form.
    ''' </summary>
    Private Const SQL_SERVER As Integer = GoHookClass.GoHookClass.DatabaseTypes.MicrosoftSQLServer

    'A SQL Server GoHook on field Title, as a caller sets one up

    Private Function NewGoHook() As GoHookClass.GoHookClass

        ' A new object per call keeps stop words, spelling pairs and status flags from one test
        ' out of another; a test that reuses one object across calls does so on purpose.
        Dim oGoHook As New GoHookClass.GoHookClass
        oGoHook.DatabaseBrand = SQL_SERVER
        oGoHook.SQLFieldName = "Title"
        NewGoHook = oGoHook

    End Function

#End Region

#Region " Phrase to clause"

    <Fact>
    Public Sub EachWordBecomesALikeJoinedWithAnd()

        ' Each word becomes its own LIKE with % on both sides, and the words are joined with an
        ' implied AND.
        Assert.Equal(" Title LIKE '%red%' AND Title LIKE '%car%' ", NewGoHook().SQLClause("red car"))

    End Sub

#End Region

#Region " Boolean search"

    <Fact>
    Public Sub OrNotHyphenAndParenthesesBecomeOperators()

        Dim oGoHook As GoHookClass.GoHookClass = NewGoHook()

        ' OR and parentheses pass through as written, while NOT is joined to the term before it
        ' with AND, giving AND NOT.
        Assert.Equal(" (Title LIKE '%red%' OR Title LIKE '%blue%') AND NOT Title LIKE '%car%' ", _
            oGoHook.SQLClause("(red OR blue) NOT car"))
        ' A leading hyphen on a word acts as NOT.
        Assert.Equal(" Title LIKE '%red%' AND NOT Title LIKE '%blue%' ", oGoHook.SQLClause("red -blue"))
        ' Both phrases had balanced parentheses, so no repair was needed.
        Assert.False(oGoHook.HaveParensChanged)

    End Sub

#End Region

#Region " Quotes"

    <Fact>
    Public Sub QuotedPhraseStaysOneTermAndAllowedSingleQuotesAreDoubled()

        Dim oGoHook As GoHookClass.GoHookClass = NewGoHook()

        ' Text between double quotes stays one term, spaces included.
        Assert.Equal(" Title LIKE '%red car%' AND Title LIKE '%blue%' ", _
            oGoHook.SQLClause(Chr(34) & "red car" & Chr(34) & " blue"))
        ' An apostrophe is not allowed by default, so it is removed and the name is matched
        ' without it.
        Assert.Equal(" Title LIKE '%OBrien%' ", oGoHook.SQLClause("O'Brien"))

        oGoHook.AllowableInputCharacters = oGoHook.AllowableInputCharacters & "'"
        ' Once the apostrophe is allowed, it is doubled so it stays inside the SQL string literal.
        Assert.Equal(" Title LIKE '%O''Brien%' ", oGoHook.SQLClause("O'Brien"))

    End Sub

#End Region

#Region " Input scrubbing"

    <Fact>
    Public Sub DisallowedCharactersAndSingleLettersAreRemoved()

        Dim oGoHook As GoHookClass.GoHookClass = NewGoHook()

        ' The semicolon and exclamation mark are removed, and the one-letter word stays in the
        ' scrubbed line but gets no term in the clause.
        Assert.Equal(" Title LIKE '%red%' AND Title LIKE '%car%' ", oGoHook.SQLClause("a red; car!"))
        Assert.Equal("a red car", oGoHook.ScrubbedInputLine)
        ' Removing characters marks the first change flag, while the second stays False because
        ' words remain to search on.
        Assert.True(oGoHook.HasInputLineHasChanged1)
        Assert.True(oGoHook.HasInputCharacters)
        Assert.False(oGoHook.HasInputLineHasChanged2)

    End Sub

#End Region

#Region " Number ranges"

    <Fact>
    Public Sub NumberRangeBecomesAnOrListAndHyphenNegatesIt()

        ' The range expands to one OR term for each number from 1990 to 1993, and the hyphen puts
        ' NOT in front of the whole group.
        Assert.Equal(" Title LIKE '%car%' AND NOT (Title LIKE '%1990%' OR Title LIKE '%1991%' OR " _
            & "Title LIKE '%1992%' OR Title LIKE '%1993%') ", NewGoHook().SQLClause("car -1990..1993"))

    End Sub

#End Region

#Region " Wildcards"

    <Fact>
    Public Sub AsteriskWordsExpandToUnderscores()

        Dim oGoHook As GoHookClass.GoHookClass = NewGoHook()
        oGoHook.MaximumAsteriskExpansion = 2

        ' With a limit of 2, a trailing asterisk gives the stem followed by zero, one and two
        ' underscores, which LIKE reads as single-character wildcards.
        Assert.Equal(" Title LIKE '%car%' AND (Title LIKE '%comp%' OR Title LIKE '%comp_%' OR " _
            & "Title LIKE '%comp__%') ", oGoHook.SQLClause("car comp*"))
        ' A leading asterisk puts the underscores before the stem instead.
        Assert.Equal(" (Title LIKE '%ing%' OR Title LIKE '%_ing%' OR Title LIKE '%__ing%') ", _
            oGoHook.SQLClause("*ing"))

    End Sub

    <Fact>
    Public Sub NegatedAsteriskWordIsExpandedUnderNot()

        Dim oGoHook As GoHookClass.GoHookClass = NewGoHook()
        oGoHook.MaximumAsteriskExpansion = 2

        Assert.Equal(" Title LIKE '%car%' AND NOT (Title LIKE '%comp%' OR Title LIKE '%comp_%' OR " _
            & "Title LIKE '%comp__%') ", oGoHook.SQLClause("car -comp*"))
        ' The hyphen inside the word is removed rather than read as NOT, and this word gets no
        ' expansion.
        Assert.Equal(" Title LIKE '%email%' ", oGoHook.SQLClause("e-mail*"))

    End Sub

#End Region

#Region " Stop words"

    <Fact>
    Public Sub StopWordsFromAnArrayEntryOfSeveralWordsAreLeftOut()

        Dim oGoHook As GoHookClass.GoHookClass = NewGoHook()
        ' The second entry holds two words separated by two spaces, yet the count is 3, so the
        ' double space adds no empty stop word.
        Dim aStopWords() As String = {"the", "a  of"}
        Dim iCount As Integer

        oGoHook.GetStopWords(aStopWords, iCount)

        Assert.Equal(3, iCount)
        Assert.Equal(" Title LIKE '%red%' AND Title LIKE '%car%' ", oGoHook.SQLClause("the red of car"))
        ' Only the stop words that appeared in the phrase are reported, in phrase order.
        Assert.Equal(2, oGoHook.HasFoundStopWords)
        Assert.Equal(New Object() {"the", "of"}, oGoHook.GetFoundStopWords.ToArray())

        ' 1100 entries of three words each give a count of 1024, so loading stops there even
        ' though the words repeat.
        oGoHook.GetStopWords(Enumerable.Repeat("x y z", 1100).ToArray(), iCount)
        Assert.Equal(1024, iCount)
        Assert.Equal(" Title LIKE '%red%' ", oGoHook.SQLClause("red"))

    End Sub

    <Fact>
    Public Sub StopWordsFromAFileAreLeftOut()

        Dim oGoHook As GoHookClass.GoHookClass = NewGoHook()
        Dim sFile As String = IO.Path.GetTempFileName()
        Dim iCount As Integer

        ' The blank line adds no stop word, and "an of" adds two.
        IO.File.WriteAllLines(sFile, {"the", "", "an of"})
        oGoHook.GetStopWordsFile(sFile, iCount)
        IO.File.Delete(sFile)

        Assert.Equal(3, iCount)
        Assert.Equal(" Title LIKE '%red%' ", oGoHook.SQLClause("the red of"))
        Assert.Equal(New Object() {"the", "of"}, oGoHook.GetFoundStopWords.ToArray())

    End Sub

#End Region

#Region " Spelling"

    <Fact>
    Public Sub MisspelledWordsFromTheSpellingFileAreReplaced()

        Dim oGoHook As GoHookClass.GoHookClass = NewGoHook()
        Dim sFile As String = IO.Path.GetTempFileName()
        Dim iCount As Integer

        ' Only the comma-separated pair counts toward the loaded total; the space-separated line,
        ' the single word and the slash line do not.
        IO.File.WriteAllLines(sFile, {"colour,color", "tyre tire", "tyre", "a/b,c"})
        oGoHook.GetSpellingFile(sFile, iCount)
        IO.File.Delete(sFile)

        Assert.Equal(1, iCount)
        ' Colour matches despite its capital and is replaced by color, while tyre stays as typed.
        Assert.Equal(" Title LIKE '%red%' AND Title LIKE '%color%' AND Title LIKE '%tyre%' ", _
            oGoHook.SQLClause("red Colour tyre"))
        Assert.Equal(1, oGoHook.HasChangedSpellingWords)

    End Sub

#End Region

#Region " Whole statement"

    <Fact>
    Public Sub PrefixSuffixAllRowsAndDefaultPhraseMakeTheStatement()

        Dim oGoHook As GoHookClass.GoHookClass = NewGoHook()

        oGoHook.SQLCommandPrefix = "SELECT * FROM Books WHERE"
        oGoHook.SQLCommandSuffix = "ORDER BY Title"
        oGoHook.AllRowsCharacter = "*"
        oGoHook.DefaultSearchPhrase = " novel "

        ' The prefix and suffix each sit one space from the padded clause, hence the double
        ' spaces.
        Assert.Equal("SELECT * FROM Books WHERE  Title LIKE '%red%'  ORDER BY Title", oGoHook.SQLClause("red"))
        ' The all-rows character drops WHERE from the prefix, giving a statement with no
        ' condition.
        Assert.Equal("SELECT * FROM Books  ORDER BY Title", oGoHook.SQLClause("*"))
        ' "a b" leaves no searchable words, so the trimmed default phrase is searched and the
        ' second change flag is set.
        Assert.Equal("SELECT * FROM Books WHERE  Title LIKE '%novel%'  ORDER BY Title", oGoHook.SQLClause("a b"))
        Assert.True(oGoHook.HasInputLineHasChanged2)

        oGoHook.DefaultSearchPhrase = "b"
        ' A default phrase with no searchable words gives an empty result.
        Assert.Equal("", oGoHook.SQLClause("a"))
        Assert.False(oGoHook.HasInputCharacters)

    End Sub

#End Region

#Region " Database brands and fields"

    <Fact>
    Public Sub EachBrandShapesFieldsItsOwnWay()

        Dim oIndexing As New GoHookClass.GoHookClass
        Dim oSQLServer As New GoHookClass.GoHookClass
        Dim oMySQL As New GoHookClass.GoHookClass
        Dim oSQLite As New GoHookClass.GoHookClass

        oIndexing.SQLFieldName = "Title"
        ' With no brand set, words come out in double quotes with the operator between them, and
        ' no field name or LIKE.
        Assert.Equal(Chr(34) & "red" & Chr(34) & " OR " & Chr(34) & "car" & Chr(34), oIndexing.SQLClause("red OR car"))

        oSQLServer.DatabaseBrand = SQL_SERVER
        oSQLServer.AddLeadingAndTrailingSpaces = True
        oSQLServer.SQLFieldName = "Title, Author"
        ' The listed fields are joined with + and padded by spaces on both sides, and the word
        ' gets spaces too, so LIKE matches it only as a whole word.
        Assert.Equal(" ' '+Title+' '+Author+' ' LIKE '% red %' ", oSQLServer.SQLClause("red"))

        oMySQL.DatabaseBrand = GoHookClass.GoHookClass.DatabaseTypes.MySQL
        oMySQL.AddLeadingAndTrailingSpaces = True
        oMySQL.SQLFieldName = "Title, Author"
        ' MySQL joins the padded fields with || instead of +.
        Assert.Equal(" ' '||Title||' '||Author||' ' LIKE '% red %' ", oMySQL.SQLClause("red"))

        oSQLite.DatabaseBrand = GoHookClass.GoHookClass.DatabaseTypes.SQLite
        oSQLite.SQLFieldName = "Title, Author"
        ' Without padding, SQLite joins the fields directly with ||.
        Assert.Equal(" Title||Author LIKE '%red%' ", oSQLite.SQLClause("red"))

    End Sub

#End Region

#Region " Shaping the output"

    <Fact>
    Public Sub DataPrefixSuffixLowerCaseLogicalsAndTokenCap()

        Dim oGoHook As GoHookClass.GoHookClass = NewGoHook()

        ' With this set, lower-case "or" is read as the operator; the comparison ignores case.
        oGoHook.IgnoreCaseInLogicals = True
        Assert.Equal(" Title LIKE '%red%' OR Title LIKE '%blue%' ", oGoHook.SQLClause("red or blue"), _
            ignoreCase:=True)

        oGoHook.SQLDataPrefix = " = '"
        oGoHook.SQLDataSuffix = "'"
        ' Data prefix and suffix replace the LIKE and % wrapping, so each word is compared for
        ' equality.
        Assert.Equal(" Title = 'RED' AND NOT Title = 'CAR' ", oGoHook.SQLClause("red not car"), ignoreCase:=True)

        oGoHook.MaximumInputWords = 3
        ' A cap of 3 leaves two words with the implied AND between them.
        Assert.Equal(" Title = 'one' AND Title = 'two' ", oGoHook.SQLClause("one two three four"), ignoreCase:=True)

    End Sub

#End Region

#Region " Logging"

    <Fact>
    Public Sub MaximumLoggingWritesTheClauseAndDetails()

        Dim oGoHook As GoHookClass.GoHookClass = NewGoHook()
        Dim sLogFile As String = AppContext.BaseDirectory & "LOGFILE.TXT"
        Dim sLog As String

        IO.File.Delete(sLogFile)
        oGoHook.LogFileLevel = GoHookClass.GoHookClass.LoggingLevel.Maximum
        oGoHook.LogRemoteIPAddress = "127.0.0.1"
        oGoHook.LogTotalDBRecords = 1234
        oGoHook.SQLClause("red car")
        sLog = IO.File.ReadAllText(sLogFile)

        Assert.Contains(" Title LIKE '%red%' AND Title LIKE '%car%' ", sLog)
        Assert.Contains(" [USR IP ADDRESS] 127.0.0.1", sLog)
        Assert.Contains(" [DBASE RECORDS ] 1,234", sLog)
        ' The details HTML uses br tags for line breaks and &nbsp; for spaces.
        Assert.Contains("<br/>&nbsp;[USR&nbsp;IP&nbsp;ADDRESS]&nbsp;127.0.0.1<br/>", oGoHook.GetGoHookDetailsHTML)

        oGoHook.SQLClause("red <i>car")
        ' Input is HTML-escaped in the details, so the tag comes out as &lt; and &gt;.
        Assert.Contains("INPUT]&nbsp;red&nbsp;&lt;i&gt;car<br/>", oGoHook.GetGoHookDetailsHTML)

    End Sub

#End Region

#Region " Counts and version"

    <Fact>
    Public Sub CountsAndVersionOfTheLastQuery()

        Dim oGoHook As GoHookClass.GoHookClass = NewGoHook()
        oGoHook.SQLClause("red OR car")

        ' "red OR car" is three tokens but two words, since the operator counts only as a token.
        Assert.Equal(3, oGoHook.TokenCount)
        Assert.Equal(2, oGoHook.WordCount)
        Assert.Equal("1.1.14 30Jan2013", oGoHook.Version)

    End Sub

#End Region

#Region " Product key"

    <Fact>
    Public Sub UnregisteredCopyKeepsFiveWordsWhateverTheKey()

        Dim oGoHook As GoHookClass.GoHookClass = NewGoHook()
        Dim sClause As String = oGoHook.SQLClause("one two three four five six seven")

        ' Without registration, only the first five words are kept.
        Assert.Equal(5, oGoHook.WordCount)
        Assert.DoesNotContain("six", sClause)

        oGoHook.ProductKey = "ABCD-1234-EFGH-5678"
        ' Setting a product key leaves the result unchanged.
        Assert.Equal(sClause, oGoHook.SQLClause("one two three four five six seven"))
        Assert.Equal(5, oGoHook.WordCount)

    End Sub

#End Region

#Region " Rules the jobs rest on"

    <Fact>
    Public Sub InputWithoutWordsGivesAnEmptyClause()

        Dim oGoHook As GoHookClass.GoHookClass = NewGoHook()

        Assert.Equal("", oGoHook.SQLClause(""))
        Assert.False(oGoHook.HasInputCharacters)
        Assert.False(oGoHook.HasInputLineHasChanged2)

        Assert.Equal("", oGoHook.SQLClause("a b c"))
        Assert.True(oGoHook.HasInputLineHasChanged2)

    End Sub

    <Fact>
    Public Sub UnbalancedOrEmptyParenthesesAreRepaired()

        Dim oUnclosed As GoHookClass.GoHookClass = NewGoHook()
        Dim oEmpty As GoHookClass.GoHookClass = NewGoHook()

        ' The missing closing parenthesis is added at the end of the clause, and the repair is
        ' flagged.
        Assert.Equal(" (Title LIKE '%red%' OR Title LIKE '%blue%' AND Title LIKE '%car%') ", _
            oUnclosed.SQLClause("(red OR blue car"))
        Assert.True(oUnclosed.HaveParensChanged)

        ' Empty parentheses are removed.
        Assert.Equal(" Title LIKE '%red%' AND Title LIKE '%car%' ", oEmpty.SQLClause("red () car"))
        Assert.True(oEmpty.HaveParensChanged)

    End Sub

    <Fact>
    Public Sub UnmatchedDoubleQuoteIsDropped()

        Dim oGoHook As GoHookClass.GoHookClass = NewGoHook()

        ' The unmatched double quote is dropped, so its words are split and searched one by one.
        Assert.Equal(" Title LIKE '%red%' AND Title LIKE '%car%' ", _
            oGoHook.SQLClause(Chr(34) & "red car"))
        Assert.True(oGoHook.HaveDoubleQuotesChanged)

    End Sub

    <Fact>
    Public Sub RangesReversedWideAndBeyondThree()

        Dim oGoHook As GoHookClass.GoHookClass = NewGoHook()
        Dim sClause As String

        ' A reversed range gives the same clause as the forward one.
        Assert.Equal(oGoHook.SQLClause("1990..1993"), oGoHook.SQLClause("1993..1990"))

        ' Only the first three ranges are expanded; the fourth comes out as its two numbers joined
        ' into one term.
        Assert.Equal(" (Title LIKE '%1%' OR Title LIKE '%2%') AND (Title LIKE '%3%' OR Title LIKE '%4%') AND " _
            & "(Title LIKE '%5%' OR Title LIKE '%6%') AND Title LIKE '%78%' ", _
            oGoHook.SQLClause("1..2 3..4 5..6 7..8"))

        sClause = oGoHook.SQLClause("1..1000")
        Assert.Equal(343, oGoHook.WordCount)
        ' These two numbers sit next to each other in the OR list, so a wide range does not list
        ' every number in between.
        Assert.Contains("'%115%' OR Title LIKE '%122%'", sClause)
        Assert.EndsWith("'%999%' OR Title LIKE '%1000%') ", sClause)

    End Sub

    <Fact>
    Public Sub AsteriskExpansionAboveTwelveIsOff()

        Dim oGoHook As GoHookClass.GoHookClass = NewGoHook()
        oGoHook.MaximumAsteriskExpansion = 13

        ' A limit above 12 turns expansion off, and the asterisk is simply dropped.
        Assert.Equal(" Title LIKE '%comp%' ", oGoHook.SQLClause("comp*"))

    End Sub

    <Fact>
    Public Sub AllRowsCharacterWithoutWhereGivesTheErrorText()

        Dim oGoHook As GoHookClass.GoHookClass = NewGoHook()
        oGoHook.SQLCommandPrefix = "SELECT * FROM Books"
        oGoHook.AllRowsCharacter = "*"

        ' The all-rows character needs WHERE in the prefix, and without it this error text comes
        ' back in place of SQL.
        Assert.Equal("WHERE clause not found in GoHook CommandPrefix property", oGoHook.SQLClause("*"))
        Assert.False(oGoHook.HasInputCharacters)

    End Sub

    <Fact>
    Public Sub LogFileLevelOutsideTheLevelsWritesNothing()

        Dim oGoHook As GoHookClass.GoHookClass = NewGoHook()
        Dim sLogFile As String = AppContext.BaseDirectory & "LOGFILE.TXT"

        IO.File.Delete(sLogFile)
        oGoHook.LogFileLevel = GoHookClass.GoHookClass.LoggingLevel.Maximum
        ' A level outside the defined levels, set after Maximum, turns logging off: no file is
        ' written and no details are kept.
        oGoHook.LogFileLevel = 9
        oGoHook.SQLClause("red car")

        Assert.False(IO.File.Exists(sLogFile))
        Assert.Null(oGoHook.GetGoHookDetailsHTML)

    End Sub

#End Region

End Class
