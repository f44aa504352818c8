''' <summary>
''' Carries an error code, description and solution text for callers; SetErrorMsg fills the code and
''' description, and the budget-head methods create one only when an operation fails.
''' </summary>
Public Class VError
    Implements IDisposable

    Public Code As Long
    Public Description As String
    Public Solution As String

    Public Function SetErrorMsg(ByVal plID As Long, ByVal psDescription As String)
        Try
            Code = plID
            Description = psDescription
        Catch oExp As Exception
        End Try
    End Function

#Region "IDisposable Support"
    '	Name 			:	Dispose
    '	Input 			:	NIL
    '	Output			:	NIL
    '	Purpose 		:	Disposes off
    Public Sub Dispose() Implements IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
