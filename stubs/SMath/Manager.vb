' Stand-in for the host's API, namespace SMath.Manager: only the members that CondRecalc and
' its example call. Terms are in postfix order: a function's arguments, then the function.
Namespace Manager

    Public Interface IPluginHandleEvaluation
        Inherits IDisposable
        ReadOnly Property Dependences As AssemblyInfo()
        ReadOnly Property TermsHandled As TermInfo()
        Sub Initialize()
    End Interface

    Public Enum TermType
        Operand
        [Function]
        [String]
    End Enum

    Public Enum FunctionSections
        Unknown
    End Enum

    Public Class TermInfo
        Public ReadOnly Property Name As String

        ''' <summary>
        ''' This stub keeps only the name and ignores the type, description, section and enabled
        ''' flag, whereas the host's TermInfo keeps them for describing the function to the user.
        ''' </summary>
        Public Sub New(name As String, type As TermType, description As String, section As FunctionSections, enabled As Boolean)
            Me.Name = name
        End Sub
    End Class

    Public Class AssemblyInfo
        ''' <summary>
        ''' Every argument is ignored by this stub, whereas the host's AssemblyInfo keeps the title,
        ''' version and identifier it is given.
        ''' </summary>
        Public Sub New(title As String, version As Version, guid As Guid)
        End Sub
    End Class

    Public Class Term
        Public ReadOnly Property Text As String
        Public ReadOnly Property Type As TermType
        Public ReadOnly Property ChildCount As Integer

        Public Sub New(text As String, type As TermType, childCount As Integer)
            Me.Text = text
            Me.Type = type
            Me.ChildCount = childCount
        End Sub
    End Class

    Public NotInheritable Class Functions
        Public Const Mat As String = "mat"
    End Class

    Public NotInheritable Class GlobalParams
        Public Const DecimalSymbol As String = "."
        Public Const ArgumentsSeparator As String = ","

        Public Shared ReadOnly Property DecimalSymbolSystem As String
            Get
                Return Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
            End Get
        End Property

        Public Shared ReadOnly Property ArgumentsSeparatorSystem As String
            Get
                Return Globalization.CultureInfo.CurrentCulture.TextInfo.ListSeparator
            End Get
        End Property
    End Class

    Public NotInheritable Class Converter

        ' The host's linear text as terms: name(a,b,...) gives each argument's terms and then the
        ' function's term, text in double quotes one String term, anything else one operand.
        Public Shared Function ToTerms(text As String) As Term()
            Dim terms As New List(Of Term)
            AddTerms(text.Trim(), terms)
            Return terms.ToArray()
        End Function

        Private Shared Sub AddTerms(text As String, terms As List(Of Term))
            If text.Length >= 2 AndAlso text.StartsWith("""") AndAlso text.IndexOf(""""c, 1) = text.Length - 1 Then
                terms.Add(New Term(text, TermType.String, 0))
                Return
            End If
            Dim open As Integer = text.IndexOf("("c)
            Dim arguments As List(Of String) = Nothing
            If open > 0 AndAlso text.EndsWith(")") AndAlso IsName(text.Substring(0, open)) Then
                arguments = SplitArguments(text.Substring(open + 1, text.Length - open - 2))
            End If
            If arguments Is Nothing Then
                terms.Add(New Term(text, TermType.Operand, 0))
                Return
            End If
            For Each argument In arguments
                AddTerms(argument.Trim(), terms)
            Next
            terms.Add(New Term(text.Substring(0, open), TermType.Function, arguments.Count))
        End Sub

        Private Shared Function IsName(text As String) As Boolean
            For Each character In text
                If Not (Char.IsLetterOrDigit(character) OrElse character = "_"c) Then Return False
            Next
            Return True
        End Function

        ' The arguments at the top level of a bracket's content, or Nothing where that bracket
        ' closes before its end.
        Private Shared Function SplitArguments(inner As String) As List(Of String)
            Dim arguments As New List(Of String)
            If inner.Trim() = "" Then Return arguments
            Dim depth As Integer = 0
            Dim quoted As Boolean = False
            Dim start As Integer = 0
            For index As Integer = 0 To inner.Length - 1
                Dim character As Char = inner(index)
                If character = """"c Then
                    quoted = Not quoted
                ElseIf quoted Then
                ElseIf character = "("c Then
                    depth += 1
                ElseIf character = ")"c Then
                    depth -= 1
                    If depth < 0 Then Return Nothing
                ElseIf character = GlobalParams.ArgumentsSeparator AndAlso depth = 0 Then
                    arguments.Add(inner.Substring(start, index - start))
                    start = index + 1
                End If
            Next
            arguments.Add(inner.Substring(start))
            Return arguments
        End Function

        ' The inverse of ToTerms.
        Public Shared Function ToStringStandard(terms As Term()) As String
            Dim texts As New List(Of String)
            For Each item In terms
                If item.Type = TermType.Function Then
                    Dim first As Integer = texts.Count - item.ChildCount
                    Dim arguments As String = String.Join(GlobalParams.ArgumentsSeparator, texts.GetRange(first, item.ChildCount))
                    texts.RemoveRange(first, item.ChildCount)
                    texts.Add(item.Text + "(" + arguments + ")")
                Else
                    texts.Add(item.Text)
                End If
            Next
            Return String.Join(GlobalParams.ArgumentsSeparator, texts)
        End Function

        ' The expression with the host's decimal symbol and argument separator in place of the system's.
        Public Shared Function CorrectExpressionString(expression As String, decimalSymbolSystem As String, decimalSymbol As String, argumentsSeparatorSystem As String, argumentsSeparator As String) As String
            Dim corrected As New System.Text.StringBuilder
            Dim index As Integer = 0
            While index < expression.Length
                If String.CompareOrdinal(expression, index, decimalSymbolSystem, 0, decimalSymbolSystem.Length) = 0 Then
                    corrected.Append(decimalSymbol)
                    index += decimalSymbolSystem.Length
                ElseIf String.CompareOrdinal(expression, index, argumentsSeparatorSystem, 0, argumentsSeparatorSystem.Length) = 0 Then
                    corrected.Append(argumentsSeparator)
                    index += argumentsSeparatorSystem.Length
                Else
                    corrected.Append(expression(index))
                    index += 1
                End If
            End While
            Return corrected.ToString()
        End Function

    End Class

End Namespace
