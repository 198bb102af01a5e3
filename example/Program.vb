' Does the host's part for one call given on the command line:
'   CondRecalcExample.exe WORKBOOK FUNCTION [ARG...]
' WORKBOOK is the workbook's path ("" for one not saved yet), each ARG the host's linear text.
Module Program

    Function Main(commandLine As String()) As Integer
        If commandLine.Length < 2 Then
            Console.WriteLine("usage: CondRecalcExample.exe WORKBOOK FUNCTION [ARG...]")
            Return 2
        End If
        Dim name As String = commandLine(1)
        Dim plugin As New CondRecalc.RecalcPlugin()
        Try
            plugin.Initialize()
            Dim args As SMath.Manager.Term()() = commandLine.Skip(2).Select(Function(argument) SMath.Manager.Converter.ToTerms(argument)).ToArray()
            Dim store As New SMath.Math.Store With {.FileName = commandLine(0)}
            Dim result As SMath.Manager.Term() = Nothing
            If Not plugin.TermsHandled.Any(Function(info) info.Name = name) OrElse
                Not plugin.ExpressionEvaluation(New SMath.Manager.Term(name, SMath.Manager.TermType.Function, args.Length), args, store, result) Then
                Console.WriteLine(name + " is not defined")
                Return 1
            End If
            Console.WriteLine(SMath.Manager.Converter.ToStringStandard(result))
            Return 0
        Catch ex As Exception
            ' the host shows the message at the expression
            Console.WriteLine(ex.Message)
            Return 1
        Finally
            plugin.Dispose()
        End Try
    End Function

End Module
