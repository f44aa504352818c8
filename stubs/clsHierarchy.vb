' Stand-in for the maker's RALNETEC.DataAccess hierarchy classes. An item of a hierarchy table
' keeps closure rows in <table>OPT (PKID, ID, ParentID, OptLevel): one row for each of its
' ancestors, top down, then one of the item with itself; OptLevel is the level of ParentID, so the
' item's own row carries the item's level (1 at the top).
Imports System.Data

Namespace RALNETEC.DataAccess
    Public Class clsEnums
        Public Enum TypeofHierarchy
            GetParent
            GetChild
            Both
        End Enum
    End Class

    Public Class clsHierarchy
        Private _miID As Integer
        Private _miParentID As Integer

        Public Property ID() As Integer
            Get
                Return _miID
            End Get
            Set(ByVal value As Integer)
                _miID = value
            End Set
        End Property

        Public Property ParentID() As Integer
            Get
                Return _miParentID
            End Get
            Set(ByVal value As Integer)
                _miParentID = value
            End Set
        End Property

        ''' <summary>
        ''' The SQL that rewrites the closure rows of the item and of its subtree under ParentID: each
        ''' node gets the new parent's rows, then its rows inside the subtree, with their levels moved.
        ''' </summary>
        Public Function SaveData(ByVal psTable As String, Optional ByVal psDataSource As String = "DataSource") As String
            Dim lsOpt As String = psTable & "OPT"
            Dim ldtParent As DataTable = clsDataAccessFunctions.Query("SELECT ParentID, OptLevel FROM " & lsOpt & " WHERE ID = @p0 ORDER BY PKID", psDataSource, ParentID)
            Dim ldtSubtree As DataTable = clsDataAccessFunctions.Query("SELECT ID, ParentID, OptLevel FROM " & lsOpt & _
                " WHERE ID IN (SELECT ID FROM " & lsOpt & " WHERE ParentID = @p0) AND ParentID IN (SELECT ID FROM " & lsOpt & " WHERE ParentID = @p0) ORDER BY PKID", psDataSource, ID)
            Dim liLevel As Integer = 1
            For Each lRow As DataRow In ldtParent.Rows
                liLevel = Math.Max(liLevel, CInt(lRow("OptLevel")) + 1)
            Next
            If ldtSubtree.Rows.Count = 0 Then ldtSubtree.Rows.Add(ID, ID, liLevel)
            Dim liShift As Integer = liLevel - CInt(ldtSubtree.Select("ID = ParentID AND ID = " & ID)(0)("OptLevel"))
            Dim lsValues As New List(Of String)
            For Each lNode As DataRow In ldtSubtree.Select("ID = ParentID", "OptLevel, ID")
                For Each lRow As DataRow In ldtParent.Rows
                    lsValues.Add("(" & CInt(lNode("ID")) & "," & CInt(lRow("ParentID")) & "," & CInt(lRow("OptLevel")) & ")")
                Next
                For Each lRow As DataRow In ldtSubtree.Select("ID = " & CInt(lNode("ID")))
                    lsValues.Add("(" & CInt(lRow("ID")) & "," & CInt(lRow("ParentID")) & "," & CInt(lRow("OptLevel")) + liShift & ")")
                Next
            Next
            Return "DELETE FROM " & lsOpt & " WHERE ID IN (" & String.Join(",", ldtSubtree.AsEnumerable().Select(Function(r) CInt(r("ID"))).Distinct()) & ");" & _
                   "INSERT INTO " & lsOpt & " (ID, ParentID, OptLevel) VALUES " & String.Join(",", lsValues)
        End Function

        ''' <summary>True when the new parent is the item itself or lies under it.</summary>
        Public Function ChkCyclicRef(ByVal psTable As String, ByVal piID As Integer, ByVal piNewParentId As Integer) As Boolean
            Return CLng(clsDataAccessFunctions.Execute("SELECT COUNT(*) FROM " & psTable & "OPT WHERE ID = @p0 AND ParentID = @p1", "DataSource", piNewParentId, piID)) > 0
        End Function
    End Class
End Namespace
