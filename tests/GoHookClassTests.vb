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
