' Base class for record entities. Each is stored as a Vidya row plus a Vidya$Record row keyed by
' LeafID, with an optional list of record flows. Derived classes call CreateRecord, UpdaeRecord
' and DeleteRecord. These run the Vidya step, the Vidya$Record step and the flow step in a fixed
' order and re-raise any failure to the caller. RecordFlows is loaded from Record_Flow the first
' time it is read and then cached, and the flow steps act on that cached list. RecordFlowRequired
' decides whether create and update touch the flows at all.
Imports CSWorkFlow
Imports RALNETEC.DataAccess.clsDataAccessFunctions
Imports RALNETEC.DataAccess.clsFunctions

Public MustInherit Class VRecord

    Inherits Vidya
    '-----------------------------------------------------------------------------------
    ' Class Level variables to preserve External record flows in an Internal arraylist.
    '-----------------------------------------------------------------------------------
    Private marrRecordFlows As ArrayList
    '-----------------------------------------------------------------------------------
    ' Class Level variables
    '-----------------------------------------------------------------------------------
    Public RecordFlowRequired As Boolean = False


#Region " routines to Create, Update, Delete  and Initialise from New"
    '********************************************************************
    '* Enter Function for Record Tables
    '********************************************************************

    Protected Sub CreateRecord()
        Dim lsSQL As String

        Try
            ' The Vidya row is created first and the Vidya$Record insert reads LeafID afterwards,
            ' so both rows use the same ID.
            CreateVidya()

            lsSQL = "INSERT INTO Vidya$Record(RecId) " & _
                    "VALUES (" & LeafID & "  )"
            UpdateData(lsSQL)

            If RecordFlowRequired = True Then
                ' Each flow in the list gets this record's LeafID as its RecId and is then
                ' created.
                CreateRecordFlow()
            End If


        Catch ex As Exception
            ErrorLog(Today, "Record", "vrecord", "CreateRecord", ex.Message)
            Err.Raise(Err.Number, Err.Source, Err.Description)


        Finally


        End Try

    End Sub

    ''' <summary>
    ''' UpdateVidya runs first. With flows enabled, only flows not yet saved are created.
    ''' </summary>
    Protected Sub UpdaeRecord()
        Try
            UpdateVidya()
            '---------------------------------------------
            'To update Non flow related things
            '---------------------------------------------

            If RecordFlowRequired = True Then
                UpdateRecordFlow()
            End If

        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally

        End Try

    End Sub


    Protected Sub DeleteRecord()

        Try
            Dim lsSQL As String
            Dim objRecordFlow As VRecordFlow
            '-----------------------------------------------------------------------------
            ' First Delete Record from Record_Flow Table
            '-----------------------------------------------------------------------------
            For Each objRecordFlow In RecordFlows
                objRecordFlow.DeleteFlow()
            Next
            '-----------------------------------------------------------------------------
            ' Delete Record from Record Table
            '-----------------------------------------------------------------------------
            lsSQL = "DELETE FROM Vidya$Record WHERE RecId = " & LeafID & ""
            DeleteData(lsSQL)
            '-----------------------------------------------------------------------------
            ' Then Delete Record from Vidya Table
            '-----------------------------------------------------------------------------
            DeleteVidya()

        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally

        End Try
    End Sub

    Protected Sub Init_Record()
        Init_Vidya()
    End Sub

#End Region

#Region " Private Routines for Record Flow"

    Public Property RecordFlows() As ArrayList
        Get
            ' Loads only once; later reads return the cached list even if Record_Flow has changed
            ' since.
            If marrRecordFlows Is Nothing Then
                Dim lsSQL As String
                Dim ldtTable As DataTable
                Dim i As Integer
                marrRecordFlows = New ArrayList
                ' With no LeafID yet, the list stays empty, so a new record starts with no flows.
                If Not LeafID = Nothing Then
                    '-----------------------------------------------------------
                    'Do it only if Exists ... that is SourceID is 
                    'Passed in Recordflowclass instance
                    '-----------------------------------------------------------
                    lsSQL = "SELECT FlowId,RecId,InwardNo,OutwardNo,InwardDate,OutwardDate, " & _
                           " FlowOrder,OriginatorState,ResponderState,PrevFlowId " & _
                           " FROM Record_Flow WHERE RecId = " & LeafID & _
                            "  ORDER BY FlowId "
                    ' Rows arrive in FlowId order. Every listed column must be non-null, because
                    ' CInt, CDate and CStr each throw on DBNull.
                    ldtTable = GetData(lsSQL).Tables(0)
                    For i = 0 To ldtTable.Rows.Count - 1
                        Dim objVRecordFlow As New VRecordFlow
                        With objVRecordFlow
                            .FlowId = CInt(ldtTable.Rows(i)("FlowId"))
                            .RecId = CInt(ldtTable.Rows(i)("RecId"))
                            .FlowOrder = CInt(ldtTable.Rows(i)("FlowOrder"))
                            .InwardDate = CDate(ldtTable.Rows(i)("InwardDate"))
                            .InwardNo = CStr(ldtTable.Rows(i)("InwardNo"))
                            .OriginatorState = CInt(ldtTable.Rows(i)("OriginatorState"))
                            .OutwardDate = CDate(ldtTable.Rows(i)("OutwardDate"))
                            .OutwardNo = CStr(ldtTable.Rows(i)("OutwardNo"))
                            .PrevFlowId = CInt(ldtTable.Rows(i)("PrevFlowId"))
                            .ResponderState = CInt(ldtTable.Rows(i)("ResponderState"))
                        End With
                        marrRecordFlows.Add(objVRecordFlow)
                    Next
                End If
            End If
            Return marrRecordFlows
        End Get
        Set(ByVal Value As ArrayList)

            ' Assigning a list replaces the cache, so later create, update and delete steps use it
            ' without reading Record_Flow.
            marrRecordFlows = Value
        End Set
    End Property
    Private Function CreateRecordFlow()

        For Each objVRecordFlow As VRecordFlow In RecordFlows
            objVRecordFlow.RecId = LeafID
            objVRecordFlow.Create()
        Next

    End Function
    Private Function UpdateRecordFlow()

        For Each objVRecordFlow As VRecordFlow In RecordFlows
            ' A FlowId of 0 marks a flow not yet saved, so it gets this record's ID and is
            ' created. Flows that already have a FlowId are left unchanged.
            If objVRecordFlow.FlowId = 0 Then
                objVRecordFlow.RecId = LeafID
                objVRecordFlow.Create()
            End If
        Next

    End Function

#End Region


End Class
