' Stand-in for the maker's CSWorkFlow.VRecordFlow: one row of the Record_Flow table.
Imports RALNETEC.DataAccess

Namespace CSWorkFlow
    Public Class VRecordFlow
        Public Property FlowId As Integer
        Public Property RecId As Integer
        Public Property InwardNo As String
        Public Property OutwardNo As String
        Public Property InwardDate As Date
        Public Property OutwardDate As Date
        Public Property FlowOrder As Integer
        Public Property OriginatorState As Integer
        Public Property ResponderState As Integer
        Public Property PrevFlowId As Integer

        ''' <summary>Writes the row and takes its new FlowId.</summary>
        Public Sub Create()
            FlowId = CInt(clsDataAccessFunctions.Execute("INSERT INTO Record_Flow (RecId, InwardNo, OutwardNo, InwardDate, OutwardDate, FlowOrder, " & _
                "OriginatorState, ResponderState, PrevFlowId) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8) RETURNING FlowId", "DataSource", _
                RecId, If(InwardNo, ""), If(OutwardNo, ""), InwardDate, OutwardDate, FlowOrder, OriginatorState, ResponderState, PrevFlowId))
        End Sub

        Public Sub DeleteFlow()
            clsDataAccessFunctions.Execute("DELETE FROM Record_Flow WHERE FlowId = @p0", "DataSource", FlowId)
        End Sub
    End Class
End Namespace
