Imports RALNETEC.DataAccess
Imports System.Data.SqlClient


''' <summary>
''' This is an abstract base that lets derived constituency classes run the base record create and
''' update through protected wrappers.
''' </summary>
Public MustInherit Class VRecordConstituency
    Inherits VRecord

    '--- Attribute Variables ---
    Private _miConstituencyID As Integer
    Public VErr As VError

    '--- Constructor ---
    Public Sub New()
        MyBase.New()
    End Sub

    '--- Attribute Properties ---
    Private Property ConstituencyID() As Integer
        Get
            Return _miConstituencyID
        End Get
        Set(ByVal Value As Integer)
            _miConstituencyID = Value
        End Set
    End Property

    '--- Methods ---
    ''''	Summary: 
    ''''	This method creates the constituency
    ''''	Exit Data: None
    Protected Sub CreateConstituency()

        Try
            'Create a new record
            CreateRecord()
        Catch ex As Exception
            ' The failure is logged and then re-raised. Unlike VRecordCadre, nothing is rolled
            ' back or stored in VErr here, so error handling is left to the derived class or its
            ' caller.
            ErrorLog(Today, "RecordConstituecny", "VRecordConstituecny", "CreateConstituency", ex.Message)
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally

        End Try

    End Sub
    Protected Sub UpdateConstituency()
        Try

            ' This re-raises any error from UpdaeRecord without logging it, unlike
            ' CreateConstituency.
            UpdaeRecord()

        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally

        End Try
    End Sub

End Class
