' Each test calls RecalcPlugin as the host does: after Initialize, with arguments in the host's
' linear text and a workbook path in a fresh folder, written with backslashes.
Public Class RecalcPluginTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own random temp folder, so files written by txt_IN or log_IN in one test
    ''' never reach another, and Dispose deletes the folder with all of them.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly workbook As String = Path.Combine(folder, "sheets", "book.sm")
    Private ReadOnly plugin As New RecalcPlugin()

    ''' <summary>
    ''' The folder exists before Initialize, so every test starts with an initialized plug-in and
    ''' somewhere to write.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(Path.Combine(folder, "sheets"))
        plugin.Initialize()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        plugin.Dispose()
        Directory.Delete(folder, True)
    End Sub

    ' The answer to name(arguments), or Nothing where the plug-in does not handle the call.
    Private Function Evaluate(fileName As String, name As String, ParamArray arguments As String()) As String
        Dim args As SMath.Manager.Term()() = arguments.Select(Function(argument) SMath.Manager.Converter.ToTerms(argument)).ToArray()
        ' Forward slashes become backslashes, the form the host writes paths in.
        Dim store As New SMath.Math.Store With {.FileName = fileName.Replace("/", "\")}
        Dim result As SMath.Manager.Term() = Nothing
        ' A declined call gives Nothing, which the tests check with Assert.Null.
        If Not plugin.ExpressionEvaluation(New SMath.Manager.Term(name, SMath.Manager.TermType.Function, args.Length), args, store, result) Then Return Nothing
        Return SMath.Manager.Converter.ToStringStandard(result)
    End Function

    <Fact>
    Public Sub HandlesItsFiveFunctionsOnly()
        ' Assert.Equal on sequences compares element by element, so this also fixes the order of
        ' the five names.
        Assert.Equal({"txt_IN", "txt_OUT", "txt_HASH", "log_IN", "log_OUT"}, plugin.TermsHandled.Select(Function(info) info.Name))
        Assert.Null(Evaluate(workbook, "txt_SUM", """data.txt"""))
        ' txt_OUT with two arguments is expected to be declined, so the argument count counts as
        ' well as the name.
        Assert.Null(Evaluate(workbook, "txt_OUT", """data.txt""", """text"""))
    End Sub

    <Fact>
    Public Sub TxtOutReadsBackWhatTxtInWroteBesideTheWorkbook()
        Assert.Equal("1", Evaluate(workbook, "txt_IN", """data.txt""", """some text"""))
        Assert.Equal("""some text""", Evaluate(workbook, "txt_OUT", """data.txt"""))
        Assert.True(File.Exists(Path.Combine(folder, "sheets", "data.txt")))
        ' A matrix goes through txt_IN and txt_OUT as its linear text and comes back unchanged.
        Assert.Equal("1", Evaluate(workbook, "txt_IN", """..\up.txt""", "mat(1,2,3,4,2,2)"))
        Assert.Equal("mat(1,2,3,4,2,2)", Evaluate(workbook, "txt_OUT", """..\up.txt"""))
        Assert.True(File.Exists(Path.Combine(folder, "up.txt")))
        ' A missing file gives a quoted message naming the full backslashed path, not an
        ' exception.
        Assert.Matches("^""reading from .*\\sheets\\missing\.txt failed""$", Evaluate(workbook, "txt_OUT", """missing.txt"""))
    End Sub

    <Fact>
    Public Sub TxtHashDependsOnTheTextOnly()
        Dim hash As String = Evaluate(workbook, "txt_HASH", """some text""")
        Assert.Equal(hash, Evaluate(workbook, "txt_HASH", """some text"""))
        Assert.NotEqual(hash, Evaluate(workbook, "txt_HASH", """other text"""))
    End Sub

    <Fact>
    Public Sub LogInNeedsASavedWorkbook()
        ' Assert.Throws needs the exact type, so log_IN must raise a plain Exception when FileName
        ' is empty.
        Dim raised As Exception = Assert.Throws(Of Exception)(Function() Evaluate("", "log_IN", "1", "2", "3"))
        Assert.Equal("Save SMath workbook first to create a log file", raised.Message)
    End Sub

    <Fact>
    Public Sub LogInReturnsItsOutputAndKeepsOneLineAnID()
        ' Four calls with only two IDs leave two lines, each holding the later output for its ID;
        ' the middle input part is matched loosely with .*.
        Assert.Equal("2.5", Evaluate(workbook, "log_IN", "12", """input""", "2.5"))
        Assert.Equal("mat(1,2,2,1)", Evaluate(workbook, "log_IN", "12", """input""", "mat(1,2,2,1)"))
        Assert.Equal("""done, 3 steps""", Evaluate(workbook, "log_IN", "1", """input""", """done, 3 steps"""))
        Assert.Equal("mat(5,1,1)", Evaluate(workbook, "log_IN", "1", """input""", "mat(5,1,1)"))
        Dim lines As String() = File.ReadAllLines(workbook + ".txt")
        Assert.Equal(2, lines.Length)
        Assert.Matches("^12-#BREAK#-.*-#BREAK#-mat\(1,2,2,1\)$", lines(0))
        Assert.Matches("^1-#BREAK#-.*-#BREAK#-mat\(5,1,1\)$", lines(1))
    End Sub

    <Fact>
    Public Sub LogOutReturnsTheLoggedOutputWhileTheInputIsUnchanged()
        Evaluate(workbook, "log_IN", """run""", "mat(1,2,3,4,2,2)", "mat(1,2,2,1)")
        ' The logged output comes back only when both ID and input match; a changed element (4 to
        ' 5) or another ID gives "recalculate".
        Assert.Equal("mat(1,2,2,1)", Evaluate(workbook, "log_OUT", """run""", "mat(1,2,3,4,2,2)"))
        Assert.Equal("""recalculate""", Evaluate(workbook, "log_OUT", """run""", "mat(1,2,3,5,2,2)"))
        Assert.Equal("""recalculate""", Evaluate(workbook, "log_OUT", """other run""", "mat(1,2,3,4,2,2)"))
        Evaluate(workbook, "log_IN", """text""", "1", """done, 3 steps""")
        Assert.Equal("""done, 3 steps""", Evaluate(workbook, "log_OUT", """text""", "1"))
    End Sub

    <Fact>
    Public Sub LogReadsNumbersInTheHostsFormatWhateverTheSystemsCulture()
        Dim culture As Globalization.CultureInfo = Globalization.CultureInfo.CurrentCulture
        ' de-DE uses a comma as its decimal separator, so "2.5" must still be written and read in
        ' the host's format; the Finally restores the culture for later tests.
        Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.Equal("mat(2.5,1,1)", Evaluate(workbook, "log_IN", """run""", "1", "mat(2.5,1,1)"))
            Assert.Equal("mat(2.5,1,1)", Evaluate(workbook, "log_OUT", """run""", "1"))
            Assert.Equal("2.5", Evaluate(workbook, "log_IN", """run""", "1", "2.5"))
            Assert.Equal("2.5", Evaluate(workbook, "log_OUT", """run""", "1"))
        Finally
            Globalization.CultureInfo.CurrentCulture = culture
        End Try
    End Sub

End Class
