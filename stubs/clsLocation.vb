' Stand-in for the maker's RALNETEC.DataAccess.clsLocation: where an item stands. It keeps one row
' an item in the table Location (ID, ParentFlag, ParentID): the item's parent, under the flag that
' tells which kind of item it is (a location sets Children; a record leaves it at 0).
Namespace RALNETEC.DataAccess
    Public Class clsLocation
        Inherits clsHierarchy

        Public Enum enParentFlag
            Children = 1
        End Enum

        Private _menParentFlag As enParentFlag

        Public Property ParentFlag() As enParentFlag
            Get
                Return _menParentFlag
            End Get
            Set(ByVal value As enParentFlag)
                _menParentFlag = value
            End Set
        End Property

        ''' <summary>Writes the item's row, or brings it up to date.</summary>
        Public Sub InsertLocation()
            clsDataAccessFunctions.Execute("INSERT INTO Location (ID, ParentFlag, ParentID) VALUES (@p0, @p1, @p2) " & _
                "ON CONFLICT (ID, ParentFlag) DO UPDATE SET ParentID = EXCLUDED.ParentID", "DataSource", ID, CInt(ParentFlag), ParentID)
        End Sub

        ''' <summary>Reads the item's parent back into ParentID; without a row it stays as it is.</summary>
        Public Sub FillLocation()
            Dim lValue As Object = clsDataAccessFunctions.Execute("SELECT ParentID FROM Location WHERE ID = @p0 AND ParentFlag = @p1", "DataSource", ID, CInt(ParentFlag))
            If lValue IsNot Nothing Then ParentID = CInt(lValue)
        End Sub

        Public Sub DeleteLocation()
            clsDataAccessFunctions.Execute("DELETE FROM Location WHERE ID = @p0 AND ParentFlag = @p1", "DataSource", ID, CInt(ParentFlag))
        End Sub
    End Class
End Namespace
