Module Program

    'Prints the SQL statement GoHookClass builds for each phrase on the command line

    Sub Main(ByVal aPhrases() As String)

        Dim oGoHook As New GoHookClass.GoHookClass
        Dim sPhrase As String

        oGoHook.DatabaseBrand = GoHookClass.GoHookClass.DatabaseTypes.MicrosoftSQLServer
        oGoHook.SQLFieldName = "Title"
        oGoHook.SQLCommandPrefix = "SELECT * FROM Books WHERE"

        For Each sPhrase In aPhrases
            Console.WriteLine(oGoHook.SQLClause(sPhrase))
        Next sPhrase

    End Sub

End Module
