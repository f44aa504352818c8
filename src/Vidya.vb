Imports RALNETEC.DataAccess

''' <summary>
''' Base for classified items. Each instance owns one row in Vidya, keyed by VidId, and that key is
''' kept in the inherited ID.
''' </summary>
Public MustInherit Class Vidya
    Inherits clsLocation

    Private _mbtClassId As Byte
    Private _mbtSubClassID As Byte
    Private _mbtTypeID As Byte
    Private _mbtSubTypeID As Byte
    Private _miLeafID As Integer
    Private _mdtLastAccessed As Date

    '	Name 			:	ClassID
    '	Purpose 		:	This stands for the ClassID
    Public Property ClassID() As Byte
        Get
            Return _mbtClassId
        End Get
        Set(ByVal value As Byte)
            _mbtClassId = value
        End Set
    End Property

    '	Name 			:	SubClassID
    '	Purpose 		:	This stands for the SubClassID
    Public Property SubClassID() As Byte
        Get
            Return _mbtSubClassID
        End Get
        Set(ByVal value As Byte)
            _mbtSubClassID = value
        End Set
    End Property

    '	Name 			:	TypeID
    '	Purpose 		:	This stands for the TypeID
    Public Property TypeID() As Byte
        Get
            Return _mbtTypeID
        End Get
        Set(ByVal value As Byte)
            _mbtTypeID = value
        End Set
    End Property

    '	Name 			:	SubtypeID
    '	Purpose 		:	This stands for the SubtypeID
    Public Property SubTypeID() As Byte
        Get
            Return _mbtSubTypeID
        End Get
        Set(ByVal value As Byte)
            _mbtSubTypeID = value
        End Set
    End Property

    '	Name 			:	LeafID
    '	Purpose 		:	This stands for the LeafID
    Public Property LeafID() As Integer
        Get
            ' LeafID is the inherited ID, so setting either one changes both.
            Return ID
        End Get
        Set(ByVal value As Integer)
            ID = value
        End Set
    End Property

    '	Name 			:	LastAccessedDate
    '	Purpose 		:	This stands for the LastAccessedDate
    Protected Property LastAccessedDate() As Date
        Get
            Return _mdtLastAccessed
        End Get
        Set(ByVal Value As Date)
            _mdtLastAccessed = Value
        End Set
    End Property

    '	Name 			:	CreateVidya
    '	Input 			:	NIL
    '	Output			:	NIL
    '	Purpose			:	Creates the record in Vidya 
    Protected Sub CreateVidya()
        Dim lsSQL As String
        Dim lbTrasacationPending As Boolean

        Try
            lbTrasacationPending = BeginTransaction()
            LastAccessedDate = Today
            lsSQL = "INSERT INTO Vidya(VidClsId,VidSubClsId,VidTypId,VidSubTypId,IdCrDt)" & _
                    " VALUES (" & ClassID & ", " & SubClassID & ",  " & TypeID & "," & SubTypeID & _
                    "," & GetQuote(LastAccessedDate, False) & ")"
            ' The key returned by AddData becomes LeafID, which later updates, reads and deletes
            ' use.
            LeafID = AddData(lsSQL, "Vidya", "DataSource")
            CommitTransaction(lbTrasacationPending)
        Catch oExp As Exception
            ErrorLog(Today, "Vidya", "Vidya", "CreateVidya", oExp.Message)
            RollBackTransaction(lbTrasacationPending)
            ' Unlike VRBudgetBudgetType, failures here are logged and then raised to the caller.
            Err.Raise(Err.Number, Err.Source, Err.Description)
        End Try
    End Sub

    '	Name 			:	UpdateVidya
    '	Input 			:	NIL
    '	Output			:	NIL
    '	Purpose			:	Updates the record in Vidya 
    Protected Sub UpdateVidya()
        Dim lsSQL As String

        Try
            ' Update overwrites IdCrDt with today's date, so the column holds the date of the last
            ' write, not of the creation.
            LastAccessedDate = Today
            lsSQL = "UPDATE Vidya SET VidClsId = " & ClassID & ", VidSubClsId = " & SubClassID & _
                    ", VidTypId = " & TypeID & ", VidSubTypId = " & SubTypeID & ", IdCrDt = " & _
                    GetQuote(LastAccessedDate, False) & "  WHERE VidId = " & LeafID & ""
            UpdateData(lsSQL, "DataSource")
        Catch oExp As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        End Try
    End Sub

    '	Name 			:	Init_Vidya
    '	Input 			:	NIL
    '	Output			:	NIL
    '	Purpose			:	Gets the record in Vidya 
    Protected Sub Init_Vidya()
        Dim lsSQL As String
        Dim ldtVidya As DataTable

        ' LeafID must be set before this call. The Item indexes below follow the order of this
        ' SELECT list. If no row matches, the properties are left unchanged.
        lsSQL = "SELECT VidClsId,VidSubClsId,VidTypId,VidSubTypId,IdCrDt FROM Vidya " & _
                "WHERE VidId = " & LeafID

        ldtVidya = GetData(lsSQL, "", Nothing, "DataSource").Tables(0)
        If Not ldtVidya Is Nothing Then
            If ldtVidya.Rows.Count <> 0 Then
                With ldtVidya.Rows(0)
                    ClassID = .Item(0)
                    SubClassID = .Item(1)
                    TypeID = .Item(2)
                    SubTypeID = .Item(3)
                    LastAccessedDate = .Item(4)
                End With
            End If
        End If
    End Sub

    '	Name 			:	DeleteVidya
    '	Input 			:	NIL
    '	Output			:	NIL
    '	Purpose			:	Deletes the record from Vidya 
    Protected Sub DeleteVidya()
        Dim lsSQL As String
        Try
            lsSQL = "DELETE FROM Vidya " & _
                    "" & _
                    "WHERE VidId = " & LeafID & ""

            DeleteData(lsSQL, "DataSource")

        Catch oExp As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        End Try
    End Sub
End Class
