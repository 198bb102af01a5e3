Imports System.Math
Imports System.IO

Public Class RecalcPlugin
    Implements SMath.Manager.IPluginHandleEvaluation
    Implements SMath.Math.IPluginLowLevelEvaluation

    ''' <summary>
    ''' Filled by Initialize and returned by TermsHandled; it lists the five function names and
    ''' signatures that this plugin claims, and stays Nothing until Initialize runs.
    ''' </summary>
    Dim termInfos() As SMath.Manager.TermInfo
    ''' <summary>
    ''' Filled by Initialize and returned by Dependences; it holds the single host assembly entry
    ''' this plugin depends on.
    ''' </summary>
    Dim assemblyInfos() As SMath.Manager.AssemblyInfo
    ''' <summary>
    ''' Set by Dispose(Boolean) so that the disposal branch runs at most once; no resources are
    ''' released in either branch.
    ''' </summary>
    Private disposedValue As Boolean

#Region "Skeleton"

    ''' <summary>
    ''' Returns whatever Initialize stored, so it returns Nothing if it is read before Initialize
    ''' has run.
    ''' </summary>
    Public ReadOnly Property Dependences() As SMath.Manager.AssemblyInfo() Implements SMath.Manager.IPluginHandleEvaluation.Dependences

        Get
            Return assemblyInfos
        End Get

    End Property

    ''' <summary>
    ''' One method serves both plugin interfaces, so both tables are built here whichever interface
    ''' the host initializes through.
    ''' </summary>
    Public Sub Initialize() Implements SMath.Manager.IPluginHandleEvaluation.Initialize, SMath.Math.IPluginLowLevelEvaluation.Initialize

        ' Each entry's name, function type and signature text must match the Text and ChildCount
        ' tests in ExpressionEvaluation: txt_IN takes 2 arguments, txt_OUT 1, txt_HASH 1, log_IN 3
        ' and log_OUT 2.
        Me.termInfos = New SMath.Manager.TermInfo() {
            New SMath.Manager.TermInfo("txt_IN", SMath.Manager.TermType.Function, "txt_IN(filename, input)", SMath.Manager.FunctionSections.Unknown, True),
            New SMath.Manager.TermInfo("txt_OUT", SMath.Manager.TermType.Function, "txt_OUT(filename)", SMath.Manager.FunctionSections.Unknown, True),
            New SMath.Manager.TermInfo("txt_HASH", SMath.Manager.TermType.Function, "txt_HASH(input)", SMath.Manager.FunctionSections.Unknown, True),
            New SMath.Manager.TermInfo("log_IN", SMath.Manager.TermType.Function, "log_IN(function ID, function output)", SMath.Manager.FunctionSections.Unknown, True),
            New SMath.Manager.TermInfo("log_OUT", SMath.Manager.TermType.Function, "log_OUT(function ID, function input)", SMath.Manager.FunctionSections.Unknown, True)
        }

        ' Declares the host application assembly with a minimum version and its identifying Guid.
        Me.assemblyInfos = New SMath.Manager.AssemblyInfo() {
            New SMath.Manager.AssemblyInfo("Smath Studio", New Version(0, 88), New Guid("a37cba83-b69c-4c71-9992-55ff666763bd"))
        }

    End Sub

    ''' <summary>
    ''' Like Dependences, this is Nothing until Initialize has filled termInfos.
    ''' </summary>
    Public ReadOnly Property TermsHandled() As SMath.Manager.TermInfo() Implements SMath.Manager.IPluginHandleEvaluation.TermsHandled

        Get
            Return termInfos
        End Get

    End Property

    ''' <summary>
    ''' Standard dispose pattern; the disposing branch is empty, so the only effect is marking the
    ''' instance disposed.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    ''' <summary>
    ''' Satisfies both IDisposable and the evaluation interface with one method; SuppressFinalize is
    ''' harmless because the class declares no finalizer.
    ''' </summary>
    Public Sub Dispose() Implements SMath.Math.IPluginLowLevelEvaluation.Dispose, IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' Writes input to fileName, replacing any existing contents, and reports the outcome as text
    ''' instead of throwing, so a failed write still produces a worksheet value.
    ''' </summary>
    Private Function txt_IN(ByVal fileName As String, ByVal input As String) As String

        Dim temp As String

        Try
            ' On success the result is the string "1"; on any exception it is a quoted message
            ' naming the file, so the caller receives text either way.
            IO.File.WriteAllText(fileName, input)
            temp = "1"
        Catch ex As Exception
            temp = """writing to " + fileName + " failed"""
        End Try

        Return temp

    End Function

    ''' <summary>
    ''' Returns the whole file as one string, or a quoted failure message if the read throws, for
    ''' example when the file is missing or the path is invalid.
    ''' </summary>
    Private Function txt_OUT(ByVal fileName As String) As String

        Dim temp As String

        Try
            temp = IO.File.ReadAllText(fileName)
        Catch ex As Exception
            temp = """reading from " + fileName + " failed"""
        End Try

        Return temp

    End Function

    ''' <summary>
    ''' Produces the decimal text of the .NET string hash of input; log_IN and log_OUT use the same
    ''' GetHashCode call to recognise an unchanged input.
    ''' </summary>
    Private Function txt_HASH(ByVal input As String) As String

        Dim temp As String

        Try
            temp = CStr(input.GetHashCode)
        Catch ex As Exception
            temp = """input hash failed"""
        End Try

        Return temp

    End Function

    ''' <summary>
    ''' Upserts one line per function ID in the log file, in the form
    ''' ID-#BREAK#-inputHash-#BREAK#-output, then converts the supplied output string (not what was
    ''' read back) into a postfix term list for the worksheet.
    ''' </summary>
    Private Function log_IN(ByVal logPATH As String, ByVal functionID As String, ByVal functionINPUT As String, ByVal functionOUTPUTtemp As String) As List(Of SMath.Manager.Term)

        ' Example: ID "f1", input hash 123 and output "5" give the entry line
        ' "f1-#BREAK#-123-#BREAK#-5".
        Dim log As String = functionID + "-#BREAK#-" + CStr(functionINPUT.GetHashCode) + "-#BREAK#-" + functionOUTPUTtemp
        Dim foundLine As String = Nothing
        Dim linesOldLog As New List(Of String)
        Dim linesIndex As Integer = 0

        'check for workbook file
        If logPATH = ".txt" Then
            ' ExpressionEvaluation builds logPATH as the workbook file name plus ".txt", so a
            ' workbook with no file name yields exactly ".txt" and is rejected here.
            Throw New Exception("Save SMath workbook first to create a log file")
        End If

        'create if not existing
        If Not IO.File.Exists(logPATH) Then
            ' A new file gets the entry without a trailing newline; the rewrite below then finds
            ' it and writes it again with WriteLine, so it is not appended twice.
            File.WriteAllText(logPATH, log)
        End If

        'try to read, write
        Try
            'read old log
            Using reader As New StreamReader(logPATH)
                ' The whole log is held in memory because the StreamWriter below truncates the
                ' file before it is rewritten.
                While Not reader.EndOfStream
                    linesOldLog.Add(reader.ReadLine())
                End While
                ' Now your list contains each line of the file
            End Using
            'find line with markers of function ID and break
            For Each line As String In linesOldLog
                ' The search requires the separator after the ID, so "f1" does not match a line
                ' for "f10".
                If line.StartsWith(functionID + "-#BREAK#-") Then
                    foundLine = line
                End If
            Next
            'write log
            Dim built As Boolean
            ' Rewrites the log line by line, replacing every line that has this ID with the new
            ' entry, so duplicate IDs all receive the same current content while other lines keep
            ' their order.
            Using writer As New StreamWriter(logPATH)
                built = False
                For Each line As String In linesOldLog
                    If line.StartsWith(functionID + "-#BREAK#-") Then
                        built = True
                        writer.WriteLine(log)
                    Else
                        writer.WriteLine(line)
                    End If
                Next
            End Using
            ' When no line had this ID, the entry is appended at the end followed by a newline.
            If built = False Then
                File.AppendAllText(logPATH, log + Environment.NewLine)
            End If
        Catch ex As Exception
            Throw New Exception("Reading/Writing entry in log file failed")
        End Try

        Dim data As Object(,)
        Dim input() As String
        Dim mat As Boolean

        'extract out of log
        Try

            'get data from string
            If functionOUTPUTtemp.StartsWith("mat(") And functionOUTPUTtemp.EndsWith(")") Then
                ' The output is treated as a matrix only when its text has the form mat(...), for
                ' example "mat(1,2,3,4,2,2)".
                mat = True
                ' Trims trailing quote and parenthesis characters, then Remove drops the leading
                ' "mat(", so "mat(1,2,3,4,2,2)" becomes "1,2,3,4,2,2".
                functionOUTPUTtemp = functionOUTPUTtemp.TrimEnd(ControlChars.Quote, ")"c, "("c)
                functionOUTPUTtemp = functionOUTPUTtemp.Remove(0, 4)
            Else
                mat = False
            End If
            ' The split on commas assumes the serialized mat form separates its arguments with
            ' commas; a scalar stays as a single element.
            input = If(mat, Split(functionOUTPUTtemp, ","), {functionOUTPUTtemp})
            ''get data from ifile
            If mat = True Then

                'define write direcion and size of array
                Dim xmax As Integer = Integer.Parse(input(input.Length - 1))
                ' The last two values are the row count and the column count, in that order; in
                ' "1,2,3,4,2,2" both are 2, giving a 2 by 2 array, and Integer.Parse throws on
                ' non-numeric sizes, which the catch turns into "check input".
                Dim ymax As Integer = Integer.Parse(input(input.Length - 2))
                Dim dataVect(ymax - 1, xmax - 1) As Object

                'write in row direction
                For Each item As String In input
                    If linesIndex < input.Length - 2 Then
                        ' x is the index modulo xmax and y is the index divided by xmax, so cells
                        ' fill row by row; with xmax = 2, index 3 maps to y = 1 and x = 1.
                        Dim x As Integer = CInt(linesIndex - Fix(linesIndex / xmax) * xmax)
                        Dim y As Integer = CInt(Fix(linesIndex / xmax))
                        Dim number As Double
                        ' Invariant culture parsing keeps "." as the decimal point; values that
                        ' are not numbers are stored as text. Too many values overflow the array
                        ' and end in "check input", while too few leave cells unset, which are
                        ' written as "0" below.
                        If Double.TryParse(input(linesIndex), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, number) Then
                            dataVect(y, x) = number
                        Else
                            dataVect(y, x) = input(linesIndex)
                        End If
                        linesIndex += 1
                    End If
                Next
                data = dataVect
            Else
                'create single value
                Dim dataVect(0, 0) As Object
                Dim number As Double
                If Double.TryParse(input(0), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, number) Then
                    dataVect(0, 0) = number
                Else
                    dataVect(0, 0) = input(0)
                End If
                data = dataVect
            End If

            'get input of function into SMath formating as array of strings
            Dim SMathFORMAT_XMAX As Integer = data.GetLength(1)
            ' The grid is flattened back into row-major strings, one per cell, using the same
            ' index-to-(y, x) mapping as when it was filled.
            Dim SMathFORMAT_YMAX As Integer = data.GetLength(0)
            Dim LENGTH As Integer = SMathFORMAT_XMAX * SMathFORMAT_YMAX
            Dim value As String = ""
            Dim output(LENGTH - 1) As String
            linesIndex = 0
            For Each item In data

                'correct string
                If linesIndex < LENGTH Then
                    Dim x As Integer = CInt(linesIndex - Fix(linesIndex / SMathFORMAT_XMAX) * SMathFORMAT_XMAX)
                    Dim y As Integer = CInt(Fix(linesIndex / SMathFORMAT_XMAX))

                    ' Cells that are Nothing become "0", so cells left unset by a short list of
                    ' values still yield a complete matrix.
                    If data(y, x) = Nothing Then
                        output(linesIndex) = "0"
                    ElseIf data(y, x).GetType Is GetType(Double) Then
                        value = data(y, x).ToString
                        ' Double.ToString may use exponent form, so "1.5E-07" becomes "1.5*10^-07"
                        ' and "2E+20" becomes "2*10^20", which can then be parsed as expressions.
                        value = value.Replace("E-", "*10^-")
                        value = value.Replace("E+", "*10^")
                        ' Converts the system decimal symbol and argument separator to the symbols
                        ' currently configured in the host.
                        value = SMath.Manager.Converter.CorrectExpressionString(value, SMath.Manager.GlobalParams.DecimalSymbolSystem, SMath.Manager.GlobalParams.DecimalSymbol, SMath.Manager.GlobalParams.ArgumentsSeparatorSystem, SMath.Manager.GlobalParams.ArgumentsSeparator)
                        output(linesIndex) = value
                    Else

                        ' Text cells pass through unchanged, except that an empty cell becomes
                        ' "0".
                        value = data(y, x).ToString
                        If value = "" Then
                            value = "0"
                        End If
                        output(linesIndex) = value
                    End If

                    linesIndex += 1
                End If
            Next

            Dim OUT_terms As New List(Of SMath.Manager.Term)

            'transform output to Term list
            For Each item In output
                ' Each cell string is parsed into its own terms and appended in cell order.
                OUT_terms.AddRange(SMath.Manager.Converter.ToTerms(item))
            Next item

            'add data if existing (means matrix)
            If mat Then
                ' In this postfix list the row count and column count follow the cell terms, and
                ' the Mat function term closes the list with 2 plus rows times columns arguments;
                ' a 2 by 2 matrix gives 6.
                OUT_terms.AddRange(SMath.Manager.Converter.ToTerms(SMathFORMAT_YMAX.ToString))
                OUT_terms.AddRange(SMath.Manager.Converter.ToTerms(SMathFORMAT_XMAX.ToString))
                OUT_terms.Add(New SMath.Manager.Term(SMath.Manager.Functions.Mat, SMath.Manager.TermType.Function, 2 + SMathFORMAT_XMAX * SMathFORMAT_YMAX))
            End If

            'set return parameters
            Return OUT_terms

        Catch ex As Exception
            Throw New Exception("check input")
        End Try

    End Function

    ''' <summary>
    ''' Looks up the log entry for functionID and returns its stored output as terms only if the
    ''' stored input hash matches the current input; otherwise it returns the string "recalculate".
    ''' </summary>
    Private Function log_OUT(ByVal logPATH As String, ByVal functionID As String, ByVal functionINPUT As String) As List(Of SMath.Manager.Term)

        Dim foundLine As String = Nothing
        Dim tempLine As String
        Dim linesOldLog As New List(Of String)
        Dim linesIndex As Integer = 0

        'check for workbook file
        If logPATH = ".txt" Then
            Throw New Exception("Save SMath workbook first to create a log file")
        End If

        'create if not existing
        If Not IO.File.Exists(logPATH) Then
            ' foundLine is still Nothing here, so a missing log file is created empty, and the
            ' lookup below then falls through to "recalculate".
            File.WriteAllText(logPATH, foundLine)
        End If

        'try to read, write and get output
        Try
            'read old log
            Using reader As New StreamReader(logPATH)
                While Not reader.EndOfStream
                    linesOldLog.Add(reader.ReadLine())
                End While
                ' Now your list contains each line of the file
            End Using

            Dim found As Boolean = False

            'find line with markers of function ID and break
            For Each line As String In linesOldLog
                ' Every line with this ID is checked and the last one decides the result, so with
                ' duplicate IDs a later line overrides an earlier one.
                If line.StartsWith(functionID + "-#BREAK#-") Then
                    found = True
                    'check if the function INPUT hash matches
                    If line.StartsWith(functionID + "-#BREAK#-" + CStr(functionINPUT.GetHashCode) + "-#BREAK#-") Then
                        foundLine = line
                    Else
                        ' The ID is known but the input hash differs, so the stored output is
                        ' treated as stale.
                        foundLine = ControlChars.Quote + "recalculate" + ControlChars.Quote
                    End If
                End If
            Next

            'input is new or changed
            If found = False Then
                ' For an unknown ID, and for a stale entry, the prefix removal that follows finds
                ' nothing to strip, so the quoted word "recalculate" passes through as a single
                ' text value.
                foundLine = ControlChars.Quote + "recalculate" + ControlChars.Quote
            End If

            'remove function ID and hash to return
            tempLine = foundLine.Replace(functionID + "-#BREAK#-" + CStr(functionINPUT.GetHashCode) + "-#BREAK#-", "")

        Catch ex As Exception
            Throw New Exception("Reading/Writing entry in log file failed")
        End Try

        'transform
        Try

            'get matrix data of output
            Dim data As Object(,)
            Dim input() As String
            Dim mat As Boolean

            'get data from string
            If tempLine.StartsWith("mat(") And tempLine.EndsWith(")") Then
                ' The rest of this method parses and converts the stored output exactly as log_IN
                ' does, so a value saved by log_IN is returned in the same form.
                mat = True
                tempLine = tempLine.TrimEnd(ControlChars.Quote, ")"c, "("c)
                tempLine = tempLine.Remove(0, 4)
            Else
                mat = False
            End If
            ' As in log_IN, the comma split assumes comma-separated mat arguments, and the last
            ' two items are the row and column counts.
            input = If(mat, Split(tempLine, ","), {tempLine})
            ''get data from ifile
            If mat = True Then

                'define write direcion and size of array
                Dim xmax As Integer = Integer.Parse(input(input.Length - 1))
                Dim ymax As Integer = Integer.Parse(input(input.Length - 2))
                Dim dataVect(ymax - 1, xmax - 1) As Object

                'write in row direction
                For Each item As String In input
                    If linesIndex < input.Length - 2 Then
                        ' Row-major placement again: index modulo column count gives x, and
                        ' integer division gives y.
                        Dim x As Integer = CInt(linesIndex - Fix(linesIndex / xmax) * xmax)
                        Dim y As Integer = CInt(Fix(linesIndex / xmax))
                        Dim number As Double
                        If Double.TryParse(input(linesIndex), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, number) Then
                            dataVect(y, x) = number
                        Else
                            dataVect(y, x) = input(linesIndex)
                        End If
                        linesIndex += 1
                    End If
                Next
                data = dataVect
            Else
                'create single value
                Dim dataVect(0, 0) As Object
                Dim number As Double
                If Double.TryParse(input(0), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, number) Then
                    dataVect(0, 0) = number
                Else
                    dataVect(0, 0) = input(0)
                End If
                data = dataVect
            End If

            'get input of function into SMath formating as array of strings
            Dim SMathFORMAT_XMAX As Integer = data.GetLength(1)
            Dim SMathFORMAT_YMAX As Integer = data.GetLength(0)
            Dim LENGTH As Integer = SMathFORMAT_XMAX * SMathFORMAT_YMAX
            Dim value As String = ""
            Dim output(LENGTH - 1) As String
            linesIndex = 0
            For Each item In data

                'correct string
                If linesIndex < LENGTH Then
                    Dim x As Integer = CInt(linesIndex - Fix(linesIndex / SMathFORMAT_XMAX) * SMathFORMAT_XMAX)
                    Dim y As Integer = CInt(Fix(linesIndex / SMathFORMAT_XMAX))

                    ' Unset cells, which occur when the stored entry has fewer values than rows
                    ' times columns, are written as "0".
                    If data(y, x) = Nothing Then
                        output(linesIndex) = "0"
                    ElseIf data(y, x).GetType Is GetType(Double) Then
                        value = data(y, x).ToString
                        value = value.Replace("E-", "*10^-")
                        value = value.Replace("E+", "*10^")
                        value = SMath.Manager.Converter.CorrectExpressionString(value, SMath.Manager.GlobalParams.DecimalSymbolSystem, SMath.Manager.GlobalParams.DecimalSymbol, SMath.Manager.GlobalParams.ArgumentsSeparatorSystem, SMath.Manager.GlobalParams.ArgumentsSeparator)
                        output(linesIndex) = value
                    Else

                        value = data(y, x).ToString
                        If value = "" Then
                            value = "0"
                        End If
                        output(linesIndex) = value
                    End If

                    linesIndex += 1
                End If
            Next

            Dim OUT_terms As New List(Of SMath.Manager.Term)

            'transform output to Term list
            For Each item In output
                ' Each cell string is parsed into terms in row-major order, before the size and
                ' Mat terms are added.
                OUT_terms.AddRange(SMath.Manager.Converter.ToTerms(item))
            Next item

            'add data if existing (means matrix)
            If mat Then
                OUT_terms.AddRange(SMath.Manager.Converter.ToTerms(SMathFORMAT_YMAX.ToString))
                OUT_terms.AddRange(SMath.Manager.Converter.ToTerms(SMathFORMAT_XMAX.ToString))
                ' The argument count of the Mat term must equal the number of cell terms plus the
                ' two size values, otherwise the host would read the postfix list wrongly.
                OUT_terms.Add(New SMath.Manager.Term(SMath.Manager.Functions.Mat, SMath.Manager.TermType.Function, 2 + SMathFORMAT_XMAX * SMathFORMAT_YMAX))
            End If

            'set return parameters
            Return OUT_terms

        Catch ex As Exception
            Throw New Exception("check input")
        End Try

    End Function

    ''' <summary>
    ''' Entry point called by the host for each function term; it returns True and sets result only
    ''' when the name and argument count match one of the five registered functions.
    ''' </summary>
    Public Function ExpressionEvaluation(ByVal root As SMath.Manager.Term, ByVal args As SMath.Manager.Term()(), ByRef store As SMath.Math.Store, ByRef result() As SMath.Manager.Term) As Boolean Implements SMath.Math.IPluginLowLevelEvaluation.ExpressionEvaluation

        ' Returning False leaves terms this plugin does not handle to the host and to other
        ' plugins.
        If root.Type <> SMath.Manager.TermType.Function Then
            Return False
        End If

        ' Both the name and the child count must match, so a call with the wrong number of
        ' arguments falls through to the final False.
        If (root.Type = SMath.Manager.TermType.Function) And (root.Text = "txt_IN") And (root.ChildCount = 2) Then
            Dim contextPath As String
            Dim filePath As String
            ' The argument is evaluated against the current store before it is converted to text,
            ' so variables and expressions can be used as file names.
            args(0) = SMath.Math.Decision.Preprocessing(args(0), store)
            filePath = SMath.Manager.Converter.ToStringStandard(args(0))
            ' The standard string form of a text value includes its quote characters, which are
            ' removed to leave a usable path.
            filePath = filePath.Replace(ControlChars.Quote, "")

            ' A path containing a drive prefix such as "C:\" is used as given; any other path is
            ' resolved relative to the workbook's folder.
            If filePath.Contains(":\") Then
                'if ok use user input
                contextPath = filePath
            Else
                'if not present expand every folder ".." to get relativ path
                'find folder level and command to why and how far to expand, use file context as base
                Dim workbookPath As String = store.FileName
                ' Counts the ".." segments, each of which moves one folder up from the workbook's
                ' folder.
                Dim words() As String = filePath.Split("\"c)
                Dim how As Integer = 0
                Dim index As Integer = 0
                For Each item In words
                    'how higher?
                    If words(index) = ".." Then
                        how += 1
                    End If
                    index += 1
                Next
                ' After the ".." segments are counted, every "..\" is removed, leaving the part of
                ' the path below the target folder.
                filePath = Replace(filePath, "..\", "")
                Dim folders() As String = workbookPath.Split("\"c)
                index = 0
                workbookPath = ""
                ' Keeps the workbook path's folders except the file name and the last `how`
                ' folders. Example: workbook "C:\a\b\sheet.sm" with "..\data.txt" gives folders
                ' {C:, a, b, sheet.sm} and how = 1, so indexes 0 to 1 are kept and the result is
                ' "C:\a\data.txt".
                While index <= folders.Length - 2 - how
                    workbookPath = workbookPath + folders(index) + "\"
                    index += 1
                End While
                contextPath = workbookPath + filePath
            End If

            args(1) = SMath.Math.Decision.Preprocessing(args(1), store)
            Dim fileINPUT As String = SMath.Manager.Converter.ToStringStandard(args(1))

            ' The result is always a single string term: "1" or a failure message.
            result = New SMath.Manager.Term() {New SMath.Manager.Term(txt_IN(contextPath, fileINPUT), SMath.Manager.TermType.String, 0)}

            Return True

        End If

        ' txt_OUT uses the same path handling as txt_IN and returns the file contents as one
        ' string term.
        If (root.Type = SMath.Manager.TermType.Function) And (root.Text = "txt_OUT") And (root.ChildCount = 1) Then
            Dim contextPath As String
            Dim filePath As String
            args(0) = SMath.Math.Decision.Preprocessing(args(0), store)
            filePath = SMath.Manager.Converter.ToStringStandard(args(0))
            filePath = filePath.Replace(ControlChars.Quote, "")

            If filePath.Contains(":\") Then
                'if ok use user input
                contextPath = filePath
            Else
                'if not present expand every folder ".." to get relativ path
                'find folder level and command to why and how far to expand, use file context as base
                Dim workbookPath As String = store.FileName
                Dim words() As String = filePath.Split("\"c)
                Dim how As Integer = 0
                Dim index As Integer = 0
                For Each item In words
                    'how higher?
                    If words(index) = ".." Then
                        how += 1
                    End If
                    index += 1
                Next
                filePath = Replace(filePath, "..\", "")
                Dim folders() As String = workbookPath.Split("\"c)
                index = 0
                workbookPath = ""
                While index <= folders.Length - 2 - how
                    workbookPath = workbookPath + folders(index) + "\"
                    index += 1
                End While
                contextPath = workbookPath + filePath
            End If

            result = New SMath.Manager.Term() {New SMath.Manager.Term(txt_OUT(contextPath), SMath.Manager.TermType.String, 0)}

            Return True

        End If

        ' The argument is evaluated and serialized before hashing, so equal expressions with equal
        ' standard text give the same hash.
        If (root.Type = SMath.Manager.TermType.Function) And (root.Text = "txt_HASH") And (root.ChildCount = 1) Then
            Dim textINPUT As String
            args(0) = SMath.Math.Decision.Preprocessing(args(0), store)
            textINPUT = SMath.Manager.Converter.ToStringStandard(args(0))

            result = New SMath.Manager.Term() {New SMath.Manager.Term(txt_HASH(textINPUT), SMath.Manager.TermType.String, 0)}

            Return True

        End If

        ' log_IN takes an ID, the current input and the output to store; only the input's hash is
        ' written to the log, not the input itself.
        If (root.Type = SMath.Manager.TermType.Function) And (root.Text = "log_IN") And (root.ChildCount = 3) Then

            Dim LOG_PATH As String
            Dim functionID As String
            Dim functionINPUT As String
            Dim functionOUTPUT As String

            args(0) = SMath.Math.Decision.Preprocessing(args(0), store)
            functionID = SMath.Manager.Converter.ToStringStandard(args(0))
            args(1) = SMath.Math.Decision.Preprocessing(args(1), store)
            functionINPUT = SMath.Manager.Converter.ToStringStandard(args(1))
            args(2) = SMath.Math.Decision.Preprocessing(args(2), store)
            functionOUTPUT = SMath.Manager.Converter.ToStringStandard(args(2))

            Try
                ' The log file sits next to the workbook, with ".txt" appended to its full file
                ' name; log_IN rejects the bare ".txt" produced when the workbook has no file
                ' name.
                LOG_PATH = store.FileName + ".txt"
            Catch ex As Exception
                Throw New Exception("Save SMath workbook first to create a log file")
            End Try

            Dim multiTerms As List(Of SMath.Manager.Term)

            'write entry is not existing or rewrite based on input hash not matching
            multiTerms = log_IN(LOG_PATH, functionID, functionINPUT, functionOUTPUT)

            ' The postfix terms are evaluated once more so that the host receives a finished
            ' value, such as a matrix built from its Mat term.
            result = SMath.Math.Decision.Preprocessing(multiTerms.ToArray, store)

            Return True

        End If

        ' log_OUT takes an ID and the current input, and either returns the logged output for that
        ' input or the text "recalculate".
        If (root.Type = SMath.Manager.TermType.Function) And (root.Text = "log_OUT") And (root.ChildCount = 2) Then

            Dim LOG_PATH As String
            Dim functionID As String
            Dim functionINPUT As String

            args(0) = SMath.Math.Decision.Preprocessing(args(0), store)
            functionID = SMath.Manager.Converter.ToStringStandard(args(0))
            args(1) = SMath.Math.Decision.Preprocessing(args(1), store)
            functionINPUT = SMath.Manager.Converter.ToStringStandard(args(1))

            Try
                ' This must form the same path as in log_IN, or log_OUT would look in a different
                ' file.
                LOG_PATH = store.FileName + ".txt"
            Catch ex As Exception
                Throw New Exception("Save SMath workbook first to create a log file")
            End Try

            Dim multiTerms As List(Of SMath.Manager.Term)

            'get data from log
            multiTerms = log_OUT(LOG_PATH, functionID, functionINPUT)

            ' As with log_IN, preprocessing turns the postfix term list into the value returned to
            ' the worksheet.
            result = SMath.Math.Decision.Preprocessing(multiTerms.ToArray, store)

            Return True

        End If

        ' Reached when the function name is not one of the five handled here, or when the argument
        ' count does not match.
        Return False

    End Function

End Class
