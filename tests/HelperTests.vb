' The public helpers on Form1.
Public Class HelperTests
    ''' <summary>
    ''' xUnit builds a new HelperTests instance for each test, so every test gets its own fresh
    ''' Form1.
    ''' </summary>
    Private ReadOnly form As New Form1()

    <Fact>
    Public Sub RetSQLQuotesEachValueForAnInList()
        Assert.Equal("'a','b','c'", form.RetSQL("a;b;c"))
        ' Surrounding spaces are trimmed and empty pieces are dropped, so " a;b; " yields two
        ' quoted values rather than four entries.
        Assert.Equal("'a','b'", form.RetSQL(" a;b; "))
        Assert.Equal("'a'", form.RetSQL("a"))
    End Sub

    <Fact>
    Public Sub RetSQLBAnswersOnlyForSeveralValues()
        Assert.Equal("'a','b','c'", form.RetSQLB("a;b;c;"))
        ' A single value gives an empty string here, while RetSQL returns "'a'" for the same
        ' input.
        Assert.Equal("", form.RetSQLB("a"))
    End Sub

    <Fact>
    Public Sub RetDateTurnsSqlDatesIntoMonthDayYear()
        Assert.Equal("12/05/2026", form.RetDate("2026-12-05"))
        Assert.Equal("12/05/2026", form.RetDate("20261205"))
        ' A partial date such as "2026-12" yields a single space rather than an empty string.
        Assert.Equal(" ", form.RetDate("2026-12"))
    End Sub

    <Fact>
    Public Sub RetDateWithATypeGivesEachForm()
        Assert.Equal("Sat, Dec 05 2026", form.RetDate("12/05/2026", "L"))
        Assert.Equal("20261205", form.RetDate("2026-12-05", "M"))
        Assert.Equal("2026-12-05", form.RetDate("12/05/2026", "S"))
        ' A seven-digit input cannot be read as a date, so the typed overload also falls back to
        ' the single space.
        Assert.Equal(" ", form.RetDate("2026125", "M"))
    End Sub
End Class
