' Stand-in for the host's API, namespace SMath.Math: only the members that CondRecalc and its
' example call. It has no variables and no symbolic maths.
Namespace Math

    Public Interface IPluginLowLevelEvaluation
        Sub Initialize()
        Sub Dispose()
        Function ExpressionEvaluation(root As Manager.Term, args As Manager.Term()(), ByRef store As Store, ByRef result As Manager.Term()) As Boolean
    End Interface

    Public Class Store
        ' The workbook's path, empty while the workbook is unsaved.
        Public Property FileName As String = ""
    End Class

    Public NotInheritable Class Decision
        Public Shared Function Preprocessing(terms As Manager.Term(), store As Store) As Manager.Term()
            Return terms
        End Function
    End Class

End Namespace
