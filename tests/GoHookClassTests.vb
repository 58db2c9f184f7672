Public Class GoHookClassTests

#Region " Definitions"

    Private Const SQL_SERVER As Integer = GoHookClass.GoHookClass.DatabaseTypes.MicrosoftSQLServer

    'A SQL Server GoHook on field Title, as a caller sets one up

    Private Function NewGoHook() As GoHookClass.GoHookClass

        Dim oGoHook As New GoHookClass.GoHookClass
        oGoHook.DatabaseBrand = SQL_SERVER
        oGoHook.SQLFieldName = "Title"
        NewGoHook = oGoHook

    End Function

#End Region

#Region " J1 - Phrase to clause"

    <Fact>
    Public Sub EachWordBecomesALikeJoinedWithAnd()

        Assert.Equal(" Title LIKE '% red %' AND Title LIKE '% car %' ", NewGoHook().SQLClause("red car"))

    End Sub

#End Region

#Region " J6 - Wildcards"

    <Fact>
    Public Sub AsteriskWordsExpandToUnderscores()

        Dim oGoHook As GoHookClass.GoHookClass = NewGoHook()
        oGoHook.MaximumAsteriskExpansion = 2

        Assert.Equal(" Title LIKE '% car %' AND (Title LIKE '% comp %' OR Title LIKE '% comp_ %' OR " _
            & "Title LIKE '% comp__ %') ", oGoHook.SQLClause("car comp*"))
        Assert.Equal(" (Title LIKE '% ing %' OR Title LIKE '% _ing %' OR Title LIKE '% __ing %') ", _
            oGoHook.SQLClause("*ing"))

    End Sub

    <Fact>
    Public Sub NegatedAsteriskWordIsExpandedUnderNot()

        Dim oGoHook As GoHookClass.GoHookClass = NewGoHook()
        oGoHook.MaximumAsteriskExpansion = 2

        Assert.Equal(" Title LIKE '% car %' AND NOT (Title LIKE '% comp %' OR Title LIKE '% comp_ %' OR " _
            & "Title LIKE '% comp__ %') ", oGoHook.SQLClause("car -comp*"))
        Assert.Equal(" Title LIKE '% email %' ", oGoHook.SQLClause("e-mail*"))

    End Sub

#End Region

#Region " J7 - Stop words"

    <Fact>
    Public Sub StopWordsFromAnArrayEntryOfSeveralWordsAreLeftOut()

        Dim oGoHook As GoHookClass.GoHookClass = NewGoHook()
        Dim aStopWords() As String = {"the", "a  of"}
        Dim iCount As Integer

        oGoHook.GetStopWords(aStopWords, iCount)

        Assert.Equal(3, iCount)
        Assert.Equal(" Title LIKE '% red %' AND Title LIKE '% car %' ", oGoHook.SQLClause("the red of car"))
        Assert.Equal(2, oGoHook.HasFoundStopWords)
        Assert.Equal(New Object() {"the", "of"}, oGoHook.GetFoundStopWords.ToArray())

    End Sub

    <Fact>
    Public Sub StopWordsFromAFileAreLeftOut()

        Dim oGoHook As GoHookClass.GoHookClass = NewGoHook()
        Dim sFile As String = IO.Path.GetTempFileName()
        Dim iCount As Integer

        IO.File.WriteAllLines(sFile, {"the", "", "an of"})
        oGoHook.GetStopWordsFile(sFile, iCount)
        IO.File.Delete(sFile)

        Assert.Equal(3, iCount)
        Assert.Equal(" Title LIKE '% red %' ", oGoHook.SQLClause("the red of"))
        Assert.Equal(New Object() {"the", "of"}, oGoHook.GetFoundStopWords.ToArray())

    End Sub

#End Region

#Region " J14 - Product key"

    <Fact>
    Public Sub UnregisteredCopyKeepsFiveWordsWhateverTheKey()

        Dim oGoHook As GoHookClass.GoHookClass = NewGoHook()
        Dim sClause As String = oGoHook.SQLClause("one two three four five six seven")

        Assert.Equal(5, oGoHook.WordCount)
        Assert.DoesNotContain("six", sClause)

        oGoHook.ProductKey = "ABCD-1234-EFGH-5678"
        Assert.Equal(sClause, oGoHook.SQLClause("one two three four five six seven"))
        Assert.Equal(5, oGoHook.WordCount)

    End Sub

#End Region

End Class
